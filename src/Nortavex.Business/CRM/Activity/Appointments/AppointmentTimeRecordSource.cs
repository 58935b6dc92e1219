/*
 * Exposes an appointment as a time record source. The employee is the assignee, and the project,
 * task and account come from the appointment's properties. Dates, caption remarks and the business
 * item come from the appointment itself.
 */
using Nortavex.Business.Erp.Services;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.CRM.Activity;
using System;

namespace Nortavex.Business.CRM.Activity.Appointments
{
public class AppointmentTimeRecordSource : ITimeRecordSource
{
    private readonly Appointment appointment;

    public AppointmentTimeRecordSource(Appointment appointment)
    {
        this.appointment = appointment;
    }

    public long EmployeeId => appointment.AssigneeUniqueId.Id;

    public long ProjectId => appointment.Properties["Activity_Project_ID"].ValueAsInt64;

    public long ProjectTaskId => appointment.Properties["Activity_ProjectTask_ID"].ValueAsInt64;

    /// <summary>
    /// The product is not read from the appointment. It is the default appointment service product
    /// from the registry, the same for every appointment.
    /// </summary>
    public long ProductId => Constants.CustomerServices.Registry.AppointmentServiceDefaultProduct.ValueId;

    public long AccountId => appointment.Properties["Activity_Account_ID"].ValueAsInt64;
    public DateTime StartDate => appointment.StartDate;

    public DateTime EndDate => appointment.EndDate;

    public string Remarks => appointment.GetCurrentDisplayCaption();

    public BusinessItem BusinessItem => appointment;
}
}
