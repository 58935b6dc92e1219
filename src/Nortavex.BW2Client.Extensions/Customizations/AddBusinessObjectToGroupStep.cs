/*
 * Defines a customization step that puts one business object into one business object group.
 * CanApply requires the group id to exist in the portal configuration with a code equal to the
 * expected code, compared case-insensitively in the current culture. Apply adds the object to that
 * group, and IsApplied looks for the stored Id among the group's members. Id holds the business
 * object id, while the group id and code stay in private fields.
 */
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations;

public class AddBusinessObjectToGroupStep : IBusinessObjectCustomizationStep, ICustomizationStep
{
	private readonly long businessObjectGroupId;

	private readonly string businessObjectGroupCode;

	public long Id { get; }

	public AddBusinessObjectToGroupStep(long businessObjectId, long businessObjectGroupId, string businessObjectGroupCode)
	{
		Id = businessObjectId;
		this.businessObjectGroupId = businessObjectGroupId;
		this.businessObjectGroupCode = businessObjectGroupCode;
	}

	public void Apply(BusinessObjectBase businessObject)
	{
		businessObject.AddToGroups(new long[1] { businessObjectGroupId });
	}

	public bool CanApply(BusinessObjectBase businessObject)
	{
		if (businessObject.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(businessObjectGroupId))
		{
			return string.Equals(businessObject.Portal.ConfigurationInfo.BusinessObjectGroupInfos[businessObjectGroupId].Code, businessObjectGroupCode, System.StringComparison.CurrentCultureIgnoreCase);
		}
		return false;
	}

	public bool IsApplied(BusinessObjectBase businessObject)
	{
		return businessObject.Portal.ConfigurationInfo.BusinessObjectGroupInfos[businessObjectGroupId].Members().Any((BusinessObjectInfo x) => x.ID == Id);
	}

	public override string ToString()
	{
		return "Add to group [" + businessObjectGroupCode + "]";
	}
}
