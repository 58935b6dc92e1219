/*
 * Defines a customization step that adds one property name to a business object's CachedProperties
 * list. Apply appends the name, and CanApply gates it on the property existing. IsApplied asks the
 * portal cache instead of reading the stored list.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Customizations;

public class AddPropertyToCacheStep : IBusinessObjectCustomizationStep, ICustomizationStep
{
	private readonly string propertyName;

	public long Id { get; }

	public AddPropertyToCacheStep(long businessObjectId, string propertyName)
	{
		Id = businessObjectId;
		this.propertyName = propertyName;
	}

	public void Apply(BusinessObjectBase businessObject)
	{
		// CachedProperties holds names joined by semicolons, and the separator is added only when
		// the list already has content. Adding C turns "A;B" into "A;B;C", and turns an empty list
		// into "C".
		string cachedProperties = businessObject.Properties["CachedProperties"].ValueAsString;
		if (!string.IsNullOrEmpty(cachedProperties))
		{
			cachedProperties += ";";
		}
		businessObject.Properties["CachedProperties"].Value = cachedProperties + propertyName;
	}

	public bool CanApply(BusinessObjectBase businessObject)
	{
		// Caching a property is allowed only when the object tracks mutations with Version,
		// Mutation or Historize.
		TrackMutationType trackMutationType = (TrackMutationType)(byte)businessObject.Properties["TrackMutations"].ValueAsInt32;
		if (businessObject.PropertyExists(propertyName))
		{
			if (trackMutationType != TrackMutationType.Historize && trackMutationType != TrackMutationType.Version)
			{
				return trackMutationType == TrackMutationType.Mutation;
			}
			return true;
		}
		return false;
	}

	public bool IsApplied(BusinessObjectBase businessObject)
	{
		// Counts as applied only when the object is cached by GUID and the cache reports a field
		// index of 0 or more for the property under the object's ID.
		if (businessObject.Portal.Cache.IsCached(businessObject.GUID))
		{
			return businessObject.Portal.Cache.GetCacheFieldIndex(businessObject.ID, propertyName) >= 0;
		}
		return false;
	}

	public override string ToString()
	{
		return "Add property [" + propertyName + "] to cache.";
	}
}
