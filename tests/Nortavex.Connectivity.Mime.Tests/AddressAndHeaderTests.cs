/*
 * Tests InternationalAddressHelper, which reports an address with a non-ASCII domain through a
 * callback, with the domain written in punycode. It also tests PrimeHeaders.IsPrimeHeader, which
 * recognises header names by their prefix.
 */
using System;
using System.Collections.Generic;
using Nortavex.Connectivity.Mime.Mail;
using Xunit;

namespace Nortavex.Connectivity.Mime.Tests
{
	public class AddressAndHeaderTests
	{
		/// <summary>
		/// Collects every callback as a caption/address pair, so an empty list means the helper
		/// left the address alone.
		/// </summary>
		private static List<(string Caption, string Email)> Fix(string name, string email)
		{
			var fixes = new List<(string, string)>();
			InternationalAddressHelper.FixInternationalEmailAddress(name, email, (caption, fixedEmail) => fixes.Add((caption, fixedEmail)));
			return fixes;
		}

		[Fact]
		public void FixInternationalEmailAddress_WritesNonAsciiDomainsInPunycode()
		{
			Assert.Equal(new[] { ("Jürg", "juerg@xn--mller-kva.ch") }, Fix("Jürg", "juerg@müller.ch"));
			// Without a name the original address is the caption.
			Assert.Equal(new[] { ("info@bücher.de", "info@xn--bcher-kva.de") }, Fix(null, "info@bücher.de"));
		}

		[Theory]
		[InlineData("anna@example.com")]
		[InlineData("no-at-sign")]
		[InlineData("\"Anna\" <anna@exämple.com>")]
		public void FixInternationalEmailAddress_LeavesAsciiMalformedAndDisplayFormsAlone(string email)
		{
			Assert.Empty(Fix("Anna", email));
		}

		[Fact]
		public void IsPrimeHeader_MatchesTheSystemPrefixInAnyCase()
		{
			Assert.True(PrimeHeaders.IsPrimeHeader(PrimeHeaders.SenderPortalGuid));
			Assert.True(PrimeHeaders.IsPrimeHeader("X-BW2-Custom"));
			Assert.False(PrimeHeaders.IsPrimeHeader("X-Mailer"));
			// An empty name throws ArgumentNullException instead of returning false.
			Assert.Throws<ArgumentNullException>(() => PrimeHeaders.IsPrimeHeader(""));
		}
	}
}
