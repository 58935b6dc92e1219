/*
 * Declares the data a time record is built from: employee, project, task, product and account ids,
 * a start date and an end date, remarks, and a business item.
 */
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Linq;

namespace Nortavex.Business.Erp.Services
{
    /// <summary>
    /// Data from which a time record is created.
    /// </summary>
    public interface ITimeRecordSource
    {
        long EmployeeId { get; }
        long ProjectId { get; }
        long ProjectTaskId { get; }
        long ProductId { get; }
        long AccountId { get; }
        DateTime StartDate { get; }
        DateTime EndDate { get; }
        string Remarks { get; }
        BusinessItem BusinessItem { get; }
    }
}
