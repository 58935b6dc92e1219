namespace Nortavex.Business.Warehouse.Planning
{
    /// <summary>A customer's own IWarehouseRepository that another part registers in the container; when one is
    /// registered, Startup serves IWarehouseRepository with it in place of the built-in one.</summary>
    public interface ICustomWarehouseRepository : IWarehouseRepository
    {
    }
}
