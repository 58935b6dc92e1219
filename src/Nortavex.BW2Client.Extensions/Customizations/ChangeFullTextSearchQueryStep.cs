/*
 * Defines a customization step that swaps a business object's fulltext query template from an
 * expected original to a custom one. CanApply allows the change only while the template still
 * equals originalQuery, ignoring case under the invariant culture. IsApplied requires both the
 * object's property and the template loaded through the fulltext index database helper to equal
 * customQuery. A property that has changed but is not yet reflected in that database therefore
 * counts as not applied.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.FullTextSearch;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations;

public class ChangeFullTextSearchQueryStep : IBusinessObjectCustomizationStep, ICustomizationStep
{
	private readonly string originalQuery;

	private readonly string customQuery;

	public long Id { get; }

	public ChangeFullTextSearchQueryStep(long businessObjectId, string originalQuery, string customQuery)
	{
		Id = businessObjectId;
		this.originalQuery = originalQuery;
		this.customQuery = customQuery;
	}

	public void Apply(BusinessObjectBase businessObject)
	{
		businessObject.Properties["BusinessObjectInfo_FulltextQueryTemplate"].Value = customQuery;
	}

	public bool CanApply(BusinessObjectBase businessObject)
	{
		return string.Equals(businessObject.Properties["BusinessObjectInfo_FulltextQueryTemplate"].ValueAsString, originalQuery, StringComparison.InvariantCultureIgnoreCase);
	}

	public bool IsApplied(BusinessObjectBase businessObject)
	{
		if (!string.Equals(businessObject.Properties["BusinessObjectInfo_FulltextQueryTemplate"].ValueAsString, customQuery, StringComparison.InvariantCultureIgnoreCase))
		{
			return false;
		}
		return string.Equals(new PrimeFTIndexDatabaseHelper(businessObject.Portal).LoadFTQueryTemplate(businessObject.ID), customQuery, StringComparison.InvariantCultureIgnoreCase);
	}

	public override string ToString()
	{
		return "Change fulltext search query to [" + StringExtensions.TruncateTo(customQuery, 50, true) + "]";
	}
}
