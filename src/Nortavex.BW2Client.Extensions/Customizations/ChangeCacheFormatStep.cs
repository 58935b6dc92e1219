/*
 * Sets one of a business object's four default cache format strings and checks whether the change
 * took effect. The constructor maps the chosen ItemCacheFormat to its property name, and Apply
 * writes the format string to that property. IsApplied reopens the item from the portal and
 * compares the stored format; when test values are given, it also renders that format against
 * them. CanApply accepts any object.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Customizations;

public class ChangeCacheFormatStep : IBusinessObjectCustomizationStep, ICustomizationStep
{
	private readonly string businessObjectPropertyName;

	private readonly ItemCacheFormat format;

	private readonly string formatString;

	private readonly string expectedResult;

	/// <summary>
	/// Holds a copy of the test values, or null when none were given; null turns off the rendering
	/// check in IsApplied.
	/// </summary>
	private readonly List<(string PropertyName, object PropertyValue)> propertyValues;

	private static readonly Dictionary<ItemCacheFormat, string> itemCacheFormatToPropertyNames = new Dictionary<ItemCacheFormat, string>
	{
		{
			ItemCacheFormat.Short,
			"CacheDefaultFormatShort"
		},
		{
			ItemCacheFormat.Medium,
			"CacheDefaultFormatMedium"
		},
		{
			ItemCacheFormat.Long,
			"CacheDefaultFormatLong"
		},
		{
			ItemCacheFormat.DropDown,
			"CacheDefaultFormatDropDown"
		}
	};

	public long Id { get; }

	public ChangeCacheFormatStep(long businessObjectId, ItemCacheFormat format, string formatString)
		: this(businessObjectId, format, formatString, null, null)
	{
	}

	public ChangeCacheFormatStep(long businessObjectId, ItemCacheFormat format, string formatString, IReadOnlyList<(string PropertyName, object PropertyValue)> testPropertyValues, string expectedResult)
	{
		Id = businessObjectId;
		this.format = format;
		// Throws KeyNotFoundException for a format other than Short, Medium, Long or DropDown.
		businessObjectPropertyName = itemCacheFormatToPropertyNames[format];
		this.formatString = formatString;
		this.expectedResult = expectedResult;
		// The list is copied, so later changes to the caller's list do not alter the check.
		propertyValues = ((testPropertyValues == null) ? null : new List<(string, object)>(testPropertyValues));
	}

	public void Apply(BusinessObjectBase businessObject)
	{
		businessObject.Properties[businessObjectPropertyName].Value = formatString;
	}

	public bool CanApply(BusinessObjectBase businessObject)
	{
		return true;
	}

	public bool IsApplied(BusinessObjectBase businessObject)
	{
		// A fresh item is created so the check reads stored settings rather than this instance's
		// unsaved edits; it is always closed in finally.
		BusinessItem businessItem = businessObject.Portal.CreateItem(businessObject.GUID, true);
		try
		{
			string actualFormatString = GetActualFormatString(businessItem.BusinessObject);
			// This is an ordinal, case-sensitive comparison, so a stored format differing only in
			// case counts as not applied.
			if (!string.Equals(actualFormatString, formatString))
			{
				return false;
			}
			// With test values given, the format is also rendered against them and must match
			// expectedResult exactly, case included.
			if (propertyValues != null)
			{
				foreach (var propertyValue in propertyValues)
				{
					businessItem.Properties[propertyValue.PropertyName].ManagedValue = propertyValue.PropertyValue;
				}
				// The stored format is rendered, which equals formatString once the check above
				// has passed.
				string result = businessItem.ReplaceSQL(actualFormatString, false, null, false);
				if (!string.Equals(expectedResult, result, StringComparison.InvariantCulture))
				{
					return false;
				}
			}
			return true;
		}
		finally
		{
			BusinessItem.CloseItemIfOpen(businessItem);
		}
	}

	public override string ToString()
	{
		return $"Change cache format {format} to {formatString}";
	}

	private string GetActualFormatString(BusinessObjectInfo businessObject)
	{
		// This reads the same setting that Apply writes, taken from the reloaded item; for
		// example, Medium reads CacheDefaultFormatMedium.
		switch (format)
		{
		case ItemCacheFormat.Short:
			return businessObject.CacheDefaultFormatShort;
		case ItemCacheFormat.Medium:
			return businessObject.CacheDefaultFormatMedium;
		case ItemCacheFormat.Long:
			return businessObject.CacheDefaultFormatLong;
		case ItemCacheFormat.DropDown:
			return businessObject.CacheDefaultFormatDropDown;
		default:
			throw new NotImplementedException();
		}
	}
}
