namespace Nortavex.Business.Common
{
    /// <summary>
    /// A converter of employee absence times that another part registers in the container; when one is registered, it serves
    /// <see cref="IEmployeeAbsenceTimeConverter"/> in place of the built-in one.
    /// </summary>
    public interface ICustomEmployeeAbsenceTimeConverter : IEmployeeAbsenceTimeConverter
    {
    }
}
