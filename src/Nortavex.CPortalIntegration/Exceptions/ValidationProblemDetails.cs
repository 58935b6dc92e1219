/*
 * Shape of an RFC 7807 problem-details body with a per-field errors map, read and written by
 * Json.NET. The negative Order values put the standard members ahead of errors when serialized.
 * JSON members that match no property are collected in Extensions.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Nortavex.CPortalIntegration.Exceptions
{
	public class ValidationProblemDetails
	{
		[JsonProperty(PropertyName = "type", Order = -5)]
		public string Type { get; set; }

		[JsonProperty(PropertyName = "title", Order = -4)]
		public string Title { get; set; }

		[JsonProperty(PropertyName = "status", Order = -3)]
		public int Status { get; set; }

		[JsonProperty(PropertyName = "detail", Order = -2)]
		public string Detail { get; set; }

		[JsonProperty(PropertyName = "instance", Order = -1)]
		public string Instance { get; set; }

		[JsonExtensionData]
		public IDictionary<string, object> Extensions { get; set; } = new Dictionary<string, object>(StringComparer.Ordinal);

		[JsonProperty(PropertyName = "errors")]
		public IDictionary<string, string[]> Errors { get; set; } = new Dictionary<string, string[]>(StringComparer.Ordinal);


	}
}
