namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum TaxRecordPeriod1Code
	{
		
		/// <summary>
		/// Month 1
		/// </summary>
		MM01,
		
		/// <summary>
		/// Month 2
		/// </summary>
		MM02,
		
		/// <summary>
		/// Month 3
		/// </summary>
		MM03,
		
		/// <summary>
		/// Month 4
		/// </summary>
		MM04,
		
		/// <summary>
		/// Month 5
		/// </summary>
		MM05,
		
		/// <summary>
		/// Month 6
		/// </summary>
		MM06,
		
		/// <summary>
		/// Month 7
		/// </summary>
		MM07,
		
		/// <summary>
		/// Month 8
		/// </summary>
		MM08,
		
		/// <summary>
		/// Month 9
		/// </summary>
		MM09,
		
		/// <summary>
		/// Month 10
		/// </summary>
		MM10,
		
		/// <summary>
		/// Month 11
		/// </summary>
		MM11,
		
		/// <summary>
		/// Month 12
		/// </summary>
		MM12,
		
		/// <summary>
		/// Quarter 1
		/// </summary>
		QTR1,
		
		/// <summary>
		/// Quarter 2
		/// </summary>
		QTR2,
		
		/// <summary>
		/// Quarter 3
		/// </summary>
		QTR3,
		
		/// <summary>
		/// Quarter 4
		/// </summary>
		QTR4,
		
		/// <summary>
		/// Half-year 1
		/// </summary>
		HLF1,
		
		/// <summary>
		/// Half-year 2
		/// </summary>
		HLF2,
	}
}
