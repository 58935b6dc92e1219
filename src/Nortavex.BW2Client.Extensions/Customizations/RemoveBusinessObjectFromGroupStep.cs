/*
 * Defines a customization step that takes one business object out of one business object group.
 * CanApply checks that the group id exists with the expected code, compared case-insensitively in
 * the current culture. Apply removes the object, and IsApplied holds once no member of the group
 * has the stored Id.
 */
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations;

public class RemoveBusinessObjectFromGroupStep : IBusinessObjectCustomizationStep, ICustomizationStep
{
	private readonly long businessObjectGroupId;

	private readonly string businessObjectGroupCode;

	public long Id { get; }

	public RemoveBusinessObjectFromGroupStep(long businessObjectId, long businessObjectGroupId, string businessObjectGroupCode)
	{
		Id = businessObjectId;
		this.businessObjectGroupId = businessObjectGroupId;
		this.businessObjectGroupCode = businessObjectGroupCode;
	}

	public void Apply(BusinessObjectBase businessObject)
	{
		businessObject.RemoveFromGroup(businessObjectGroupId);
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
		// All returns true for a group with no members, so an empty group counts as applied.
		return businessObject.Portal.ConfigurationInfo.BusinessObjectGroupInfos[businessObjectGroupId].Members().All((OblaTec.BW2Browser.Infos.BusinessObjectInfo x) => x.ID != Id);
	}

	public override string ToString()
	{
		return "Remove from group [" + businessObjectGroupCode + "]";
	}
}
