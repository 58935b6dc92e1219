using System.Xml.Serialization;
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V04.Camt053 {

	/// <remarks/>
	[System.SerializableAttribute()]
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.04")]
	public class AccountStatement4 {
		private string idField;
		private Pagination stmtPgntnField;
		private string elctrncSeqNbField;
		private bool elctrncSeqNbFieldSpecified;
		private decimal lglSeqNbField;
		private bool lglSeqNbFieldSpecified;
		private Iso8601DateTime creDtTmField;
		private DateTimePeriodDetails frToDtField;
		private CopyDuplicate1Code cpyDplctIndField;
		private bool cpyDplctIndFieldSpecified;
		private ReportingSource1Choice rptgSrcField;
		private CashAccount25 acctField;
		private CashAccount24 rltdAcctField;
		private AccountInterest2[] intrstField;
		private CashBalance3[] balField;
		private TotalTransactions4 txsSummryField;
		private ReportEntry4[] ntryField;
		private string addtlStmtInfField;

		/// <remarks/>
		public string Id {
			get {
				return idField;
			}
			set {
				idField = value;
			}
		}

		/// <remarks/>
		public Pagination StmtPgntn {
			get {
				return stmtPgntnField;
			}
			set {
				stmtPgntnField = value;
			}
		}

		/// <remarks/>
		public string ElctrncSeqNb {
			get {
				return elctrncSeqNbField;
			}
			set {
				elctrncSeqNbField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool ElctrncSeqNbSpecified {
			get {
				return this.elctrncSeqNbFieldSpecified;
			}
			set {
				this.elctrncSeqNbFieldSpecified = value;
			}
		}

		/// <remarks/>
		public decimal LglSeqNb {
			get {
				return lglSeqNbField;
			}
			set {
				lglSeqNbField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool LglSeqNbSpecified {
			get {
				return this.lglSeqNbFieldSpecified;
			}
			set {
				this.lglSeqNbFieldSpecified = value;
			}
		}

		/// <remarks/>
		public Iso8601DateTime CreDtTm {
			get {
				return creDtTmField;
			}
			set {
				creDtTmField = value;
			}
		}

		/// <remarks/>
		public DateTimePeriodDetails FrToDt {
			get {
				return frToDtField;
			}
			set {
				frToDtField = value;
			}
		}

		/// <remarks/>
		public CopyDuplicate1Code CpyDplctInd {
			get {
				return cpyDplctIndField;
			}
			set {
				cpyDplctIndField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool CpyDplctIndSpecified {
			get {
				return this.cpyDplctIndFieldSpecified;
			}
			set {
				this.cpyDplctIndFieldSpecified = value;
			}
		}

		/// <remarks/>
		public ReportingSource1Choice RptgSrc {
			get {
				return rptgSrcField;
			}
			set {
				rptgSrcField = value;
			}
		}

		/// <remarks/>
		public CashAccount25 Acct {
			get {
				return acctField;
			}
			set {
				acctField = value;
			}
		}

		/// <remarks/>
		public CashAccount24 RltdAcct {
			get {
				return rltdAcctField;
			}
			set {
				rltdAcctField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlElementAttribute("Intrst")]
		public AccountInterest2[] Intrst {
			get {
				return intrstField;
			}
			set {
				intrstField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlElementAttribute("Bal")]
		public CashBalance3[] Bal {
			get {
				return balField;
			}
			set {
				balField = value;
			}
		}

		/// <remarks/>
		public TotalTransactions4 TxsSummry {
			get {
				return txsSummryField;
			}
			set {
				txsSummryField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlElementAttribute("Ntry")]
		public ReportEntry4[] Ntry {
			get {
				return ntryField;
			}
			set {
				ntryField = value;
			}
		}

		/// <remarks/>
		public string AddtlStmtInf {
			get {
				return addtlStmtInfField;
			}
			set {
				addtlStmtInfField = value;
			}
		}
	}

	/// <remarks/>
	[System.SerializableAttribute()]
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.04")]
	public class OriginalBusinessQuery1 {
		private string msgIdField;
		private string msgNmIdField;
		private Iso8601DateTime creDtTmField;
		private bool creDtTmFieldSpecified;

		/// <remarks/>
		public string MsgId {
			get {
				return msgIdField;
			}
			set {
				msgIdField = value;
			}
		}

		/// <remarks/>
		public string MsgNmId {
			get {
				return msgNmIdField;
			}
			set {
				msgNmIdField = value;
			}
		}

		/// <remarks/>
		public Iso8601DateTime CreDtTm {
			get {
				return creDtTmField;
			}
			set {
				creDtTmField = value;
			}
		}

		/// <remarks/>
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool CreDtTmSpecified {
			get {
				return this.creDtTmFieldSpecified;
			}
			set {
				this.creDtTmFieldSpecified = value;
			}
		}
	}

	/// <remarks/>
	[System.SerializableAttribute()]
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.04")]
	public class DateAndPlaceOfBirth {
		private Iso8601DateTime birthDtField;
		private string prvcOfBirthField;
		private string cityOfBirthField;
		private string ctryOfBirthField;

		/// <remarks/>
		public Iso8601DateTime BirthDt {
			get {
				return birthDtField;
			}
			set {
				birthDtField = value;
			}
		}

		/// <remarks/>
		public string PrvcOfBirth {
			get {
				return prvcOfBirthField;
			}
			set {
				prvcOfBirthField = value;
			}
		}

		/// <remarks/>
		public string CityOfBirth {
			get {
				return cityOfBirthField;
			}
			set {
				cityOfBirthField = value;
			}
		}

		/// <remarks/>
		public string CtryOfBirth {
			get {
				return ctryOfBirthField;
			}
			set {
				ctryOfBirthField = value;
			}
		}
	}
}
