namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// PIEC: Pieces (Number of pieces).//TONS: Tons.//FOOT: Foot.//GBGA: Gallon (UK).//USGA: Gallon (US).//GRAM: Gram.//INCH: Inch.//KILO: Kilogram.//PUND: Pound.//METR: Metre.//CMET: Centimetre.//MMET: Millimetre.//LITR: Litre.//CELI: Centilitre.//MILI: Millilitre.//GBOU: Ounce (UK liquid).//USOU: Ounce (US liquid).//GBQA: Quart (UK).//USQA: Quart (US).//GBPI: Pint (UK).//USPI: Pint (US).//MILE: Mile (Statute mile).//KMET: Kilometre.//YARD: Yard.//SQKI: Square Kilometre.//HECT: Hectare.//ARES: Are (100 Square Metres).//SMET: Square Metre.//SCMT: Square Centimetre.//SMIL: Square Mile.//SQMI: Square Mile.//SQYA: Square Yard.//SQFO: Square Foot.//SQIN: Square Inch.//ACRE: Acre (4046.9 square metres).
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum UnitOfMeasure1Code
	{
		
		/// <summary>
		/// Pieces (Number of pieces)
		/// </summary>
		PIEC,
		
		/// <summary>
		/// Tons
		/// </summary>
		TONS,
		
		/// <summary>
		/// Foot
		/// </summary>
		FOOT,
		
		/// <summary>
		/// Gallon (UK)
		/// </summary>
		GBGA,
		
		/// <summary>
		/// Gallon (US)
		/// </summary>
		USGA,
		
		/// <summary>
		/// Gram
		/// </summary>
		GRAM,
		
		/// <summary>
		/// Inch
		/// </summary>
		INCH,
		
		/// <summary>
		/// Kilogram
		/// </summary>
		KILO,
		
		/// <summary>
		/// Pound
		/// </summary>
		PUND,
		
		/// <summary>
		/// Metre
		/// </summary>
		METR,
		
		/// <summary>
		/// Centimetre
		/// </summary>
		CMET,
		
		/// <summary>
		/// Millimetre
		/// </summary>
		MMET,
		
		/// <summary>
		/// Litre
		/// </summary>
		LITR,
		
		/// <summary>
		/// Centilitre
		/// </summary>
		CELI,
		
		/// <summary>
		/// Millilitre
		/// </summary>
		MILI,
		
		/// <summary>
		/// Ounce (UK liquid)
		/// </summary>
		GBOU,
		
		/// <summary>
		/// Ounce (US liquid)
		/// </summary>
		USOU,
		
		/// <summary>
		/// Quart (UK)
		/// </summary>
		GBQA,
		
		/// <summary>
		/// Quart (US)
		/// </summary>
		USQA,
		
		/// <summary>
		/// Pint (UK)
		/// </summary>
		GBPI,
		
		/// <summary>
		/// Pint (US)
		/// </summary>
		USPI,
		
		/// <summary>
		/// Mile (Statute mile)
		/// </summary>
		MILE,
		
		/// <summary>
		/// Kilometre
		/// </summary>
		KMET,
		
		/// <summary>
		/// Yard
		/// </summary>
		YARD,
		
		/// <summary>
		/// Square Kilometre
		/// </summary>
		SQKI,
		
		/// <summary>
		/// Hectare
		/// </summary>
		HECT,
		
		/// <summary>
		/// Are (100 Square Metres)
		/// </summary>
		ARES,
		
		/// <summary>
		/// Square Metre
		/// </summary>
		SMET,
		
		/// <summary>
		/// Square Centimetre
		/// </summary>
		SCMT,
		
		/// <summary>
		/// Square Mile
		/// </summary>
		SMIL,
		
		/// <summary>
		/// Square Mile
		/// </summary>
		SQMI,
		
		/// <summary>
		/// Square Yard
		/// </summary>
		SQYA,
		
		/// <summary>
		/// Square Foot
		/// </summary>
		SQFO,
		
		/// <summary>
		/// Square Inch
		/// </summary>
		SQIN,
		
		/// <summary>
		/// Acre (4046.9 square metres)
		/// </summary>
		ACRE,
	}
}
