namespace Nortavex.Business.Finance
{
    /// <summary>A customer's own ILiquidityPlanningCalculationService that another part registers in the container; when one is
    /// registered, Startup serves ILiquidityPlanningCalculationService with it in place of the built-in one.</summary>
    public interface ICustomLiquidityPlanningCalculationService : ILiquidityPlanningCalculationService
    {
    }
}
