using System;
using OblaTec.BW2Browser;
using Nortavex.Business.Erp.Services;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.CustomerServices.Objects;

namespace Nortavex.Business.ERP.Services
{
    /// <summary>
    /// Provide code for service creation
    /// </summary>
    public class TimeRecordCreator : ITimeRecordCreator
    {
        private readonly Portal portal;

        public TimeRecordCreator(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Create a service in the name of employee using attributes of parameter source which implements ITimeRecordSource interface.
        /// It automatically saves and closes the servise
        /// </summary>
        /// <param name="source"></param>
        /// <exception cref="BW2CancelledException">Cases:
        /// 1. Failure to create a service using parameter values. Possible reasons: insufficient permissions or missing required property
        /// 2. Some value in the service was reset after assignment which indicates that some property of the operation (like product or project) was completed to their default value</exception>
        public void CreateTimeRecord(ITimeRecordSource source)
        {
            try
            {
                // Zero means unset. Project and product are both required before an item is
                // created.
                if (source.ProjectId == 0 || source.ProductId == 0)
                {
                    throw new BW2CancelledException(
                        $"Product {source.ProductId} and project {source.ProjectId} should be defined");
                }

                // Creates the service through the source's business item when there is one,
                // otherwise directly on the portal.
                var item = source.BusinessItem is null
                    ? portal.CreateItem(Constants.CustomerServices.Objects.Service.Guid) 
                    : source.BusinessItem.CreateItem(Constants.CustomerServices.Objects.Service.Guid);
                var employee = item.Properties["Service_Personnel_ID"];
                var product = item.Properties["Service_Product_ID"];
                var project = item.Properties["Service_Project_ID"];
                var projectTask = item.Properties["Service_ProjectTask_ID"];
                // Project and task are set before product and employee. Later assignments can
                // cause defaults to be filled into earlier fields, and the checks below catch
                // that.
                project.Value = source.ProjectId; 
                projectTask.Value = source.ProjectTaskId; 
                employee.Value = source.EmployeeId; 
                item.Properties["Service_Account_ID"].Value = source.AccountId;
                product.Value = source.ProductId;
                // The property may silently reject or replace a value. A mismatch here is turned
                // into an error instead of saving wrong data.
                if (product.ValueAsInt64 != source.ProductId)
                {
                    throw new BW2CancelledException($"Product {source.ProductId} was reset to {product.ValueAsInt64}");
                }

                if (employee.ValueAsInt64 != source.EmployeeId)
                {
                    throw new BW2CancelledException($"Employee {source.EmployeeId} was reset to {employee.ValueAsInt64}");
                }

                if (project.ValueAsInt64 != source.ProjectId)
                {
                    throw new BW2CancelledException($"Project {source.ProjectId} was reset to {project.ValueAsInt64}");
                }

                if (projectTask.ValueAsInt64 != source.ProjectTaskId)
                {
                    throw new BW2CancelledException($"Project task {source.ProjectTaskId} was reset to {projectTask.ValueAsInt64}");
                }

                // Dates and remarks are set after the checks, so a reset can only affect the four
                // ID fields checked above.
                item.Properties["Service_DateStart"].Value = source.StartDate;
                item.Properties["Service_DateEnd"].Value = source.EndDate;
                item.Properties["Service_Remarks"].Value = source.Remarks;

                item.SaveAndClose();
            }
            catch (Exception e)
            {
                portal.Trace.Log(e, "Failed to create a service", this);
                var message = new LocalizableMessage(
                    "AppointmentServiceCannotBeCreated",
                    "Service cannot be created. Employee [{employee:short}]" +
                        " should have permissions to create services in project [{project:short}] with the product [{product:short}].");
                message.SetId("project", source.ProjectId);
                message.SetId("product", source.ProductId);
                message.SetId("employee", source.EmployeeId);
                throw new LocalizableException(message);
            }

        }
    }
}
