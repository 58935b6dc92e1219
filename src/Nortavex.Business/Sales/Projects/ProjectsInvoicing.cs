/*
 * Links project invoicing rules to projects and runs periodic project invoicing.
 * InvoicingRuleSettings is a child business item of a project or project task: on creation it
 * finds its owner from the parent's properties and loads the matching rule into two runtime
 * properties. It then writes the max amount back to a rule item whenever the parent is saved, or
 * when the tree grid's New menu item is used. ProjectInvoicing runs InvoiceGenerator for one
 * project inside a single database transaction and reports the number of invoiced items through a
 * progress event.
 */
using System;
using BusinessSuite = OblaTec.BusinessSuite;

namespace Nortavex.Business.Sales.Projects
{
	#region InvoicingRuleSettings

	public class InvoicingRuleSettings : OblaTec.BW2Browser.BusinessObjects.BusinessItem
	{
		#region Constants

		private const string PropertyNameRuntimeProjectInvoicingRuleID = "Runtime_ProjectInvoicingRule_ID";
		private const string PropertyNameRuntimeProjectInvoicingRuleMaxAmount = "Runtime_ProjectInvoicingRule_MaxAmount";
		private const string PropertyNameProjectTaskId = "ProjectTask_ID";
		private const string PropertyNameProjectTaskProjectId = "ProjectTask_Project_ID";
		private const string PropertyNameProjectId = "Project_ID";
		private const string PropertyNameProjectManagementManager = "ProjectManagement_IsManager";
		private const string PropertyNameInvoicingRuleProjectId = "ProjectInvoicingRule_Project_ID";
		private const string PropertyNameInvoicingRuleProjectTaskId = "ProjectInvoicingRule_ProjectTask_ID";
		private const string PropertyNameInvoicingRuleMaxAmount = "ProjectInvoicingRule_MaxAmount";
		private const string OidInvoicingRule = "7965c5c4-aa8d-40f1-afe7-16148d5fc115";

		#endregion Constants

		#region Members

		/// <summary>
		/// Id of the task if the parent is a task, otherwise of the project; zero means no saved
		/// owner, which makes the item read-only and blocks creating or updating a rule.
		/// </summary>
		private long m_OwnerId;
		private long m_ProjectId;
		private long m_ProjectTaskId;

		#endregion Members

		#region Public and Protected Interface

		#region Public and Protected Properties

		/// <summary>
		/// Zero until a rule has been loaded or created; CreateRule and UpdateRule use this to
		/// choose their path.
		/// </summary>
		public long RuleId
		{
			get
			{
				return Convert.ToInt64(base.Properties[PropertyNameRuntimeProjectInvoicingRuleID].Value);
			}
		}
		#endregion Public and Protected Properties

		#region Public and Protected Methods. ...

		/// <summary>
		/// The two runtime properties must exist before the rule lookup fills them. A project-level
		/// rule is matched by a null task id, which is how CreateRule stores it, so project and
		/// task rules do not collide.
		/// </summary>
		protected override void OnCreate()
		{
			base.OnCreate();
			base.Properties.Add(PropertyNameRuntimeProjectInvoicingRuleID,
				OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
				true,
				OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal,
				0);
			base.Properties.Add(PropertyNameRuntimeProjectInvoicingRuleMaxAmount,
				OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal,
				true,
				OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal,
				0);

			if (base.Parent != null)
			{
				SetParentIds();

				base.Parent.AfterSave += Parent_AfterSave;

				// read rule data if set
				if (m_OwnerId != 0)
				{
					System.Text.StringBuilder sqlBuilder = new System.Text.StringBuilder("SELECT ProjectInvoicingRule_ID, ProjectInvoicingRule_MaxAmount FROM terpProjectInvoicingRules WHERE ProjectInvoicingRule_Project_ID = ");
					sqlBuilder.Append(m_ProjectId);
					if (m_ProjectTaskId != 0)
					{
						sqlBuilder.Append(" AND ProjectInvoicingRule_ProjectTask_ID = ").Append(m_ProjectTaskId);
					}
					else
					{
						sqlBuilder.Append(" AND ProjectInvoicingRule_ProjectTask_ID IS NULL");
					}
					OblaTec.BW2Browser.Tools.Table tbl = Portal.GetTable(sqlBuilder.ToString());

					if (tbl.RowCount > 0)
					{
						base.Properties[PropertyNameRuntimeProjectInvoicingRuleID].Value = Convert.ToInt64(tbl.GetValue(0, 0));
						base.Properties[PropertyNameRuntimeProjectInvoicingRuleMaxAmount].Value = Convert.ToDecimal(tbl.GetValue(0, 1));
					}
				}
			}

			// set read only flag
			SetReadOnly();
		}

		/// <summary>
		/// A parent that has ProjectTask_ID is treated as a task, even if it also has Project_ID;
		/// otherwise Project_ID is used. All ids are reset first, so a parent with neither property
		/// leaves the owner at zero.
		/// </summary>
		private void SetParentIds()
		{
			m_OwnerId = 0;
			m_ProjectId = 0;
			m_ProjectTaskId = 0;

			if (base.Parent != null)
			{
				if (base.Parent.Properties.Exists(PropertyNameProjectTaskId))
				{
					m_ProjectId = Convert.ToInt64(base.Parent.Properties[PropertyNameProjectTaskProjectId].Value);
					m_ProjectTaskId = Convert.ToInt64(base.Parent.Properties[PropertyNameProjectTaskId].Value);

					m_OwnerId = m_ProjectTaskId;
				}
				else if (base.Parent.Properties.Exists(PropertyNameProjectId))
				{
					m_ProjectId = Convert.ToInt64(base.Parent.Properties[PropertyNameProjectId].Value);

					m_OwnerId = m_ProjectId;
				}
			}
		}

		/// <summary>
		/// Writable only with a non-zero owner, and, when the parent has
		/// ProjectManagement_IsManager, only if that flag is true.
		/// </summary>
		private void SetReadOnly()
		{
			bool readOnly = (m_OwnerId == 0);

			if (!readOnly && base.Parent != null && base.Parent.Properties.Exists(PropertyNameProjectManagementManager))
			{
				readOnly = !Convert.ToBoolean(base.Parent.Properties[PropertyNameProjectManagementManager].Value);
			}

			base.ReadOnly = readOnly;
		}

		/// <summary>
		/// Marks the host modified for visible edits of the max amount, so the parent gets saved
		/// and Parent_AfterSave stores the value.
		/// </summary>
		protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			if (String.CompareOrdinal(sender.Name, PropertyNameRuntimeProjectInvoicingRuleMaxAmount) == 0 && this.Visible)
			{
				Host.Modified = true;
			}
		}
		#region Menu Item -> New

		/// <summary>
		/// Creates the rule directly when New is chosen in a tree grid and no rule exists yet; a
		/// failure is swallowed and the event marked handled.
		/// </summary>
		protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
		{
			base.OnControlEvent(sender, e);

			if (sender is OblaTec.BW2Browser.Controls.TreeGrid && String.CompareOrdinal(e.Name, "MenuItem.NewItem") == 0 && RuleId == 0)
			{
				// create rule
				try
				{
					CreateRule();
				}
				catch
				{
					// ignore and continue
					e.Handled = true;
				}
			}
		}

		#endregion Menu Item -> New

		#endregion Public and Protected Methods. ...

		#endregion Public and Protected Interface

		#region Private Interface

		#region Methods

		/// <summary>
		/// Ids are re-read after the save because a newly created parent only has a non-zero id
		/// once it is saved. The rule is written only if the max amount changed.
		/// </summary>
		private void Parent_AfterSave(OblaTec.BW2Browser.BusinessObjects.BusinessItem sender)
		{
			SetParentIds();
			SetReadOnly();

			if (base.Properties[PropertyNameRuntimeProjectInvoicingRuleMaxAmount].HasChanged)
			{
				if (RuleId == 0)
				{
					CreateRule();
				}
				else
				{
					UpdateRule();
				}
			}
		}

		/// <summary>
		/// Creates a new invoicing rule in which property Runtime_ProjectInvoicingRule_MaxAmount value will be stored, but doesn't save parent item
		/// </summary>
		public void CreateRule()
		{
			if (RuleId != 0)
			{
				throw new InvalidOperationException("Project invoicing rule already exists");
			}
			// check owner id - parent should be an instance of ProjectBO or ProjectTaskBO
			if (m_OwnerId == 0)
			{
				throw new InvalidOperationException("Project invoicing rule cannot be created without a valid owner id");
			}

			// The task id is set only for task owners, so a project-level rule keeps a null task
			// id and matches the IS NULL lookup in OnCreate.
			OblaTec.BW2Browser.BusinessObjects.BusinessItem invoicingRule = base.Portal.CreateItem(OidInvoicingRule, false);
			invoicingRule.Properties[PropertyNameInvoicingRuleProjectId].Value = m_ProjectId;
			if (m_ProjectTaskId != 0)
			{
				invoicingRule.Properties[PropertyNameInvoicingRuleProjectTaskId].Value = m_ProjectTaskId;
			}
			invoicingRule.Properties[PropertyNameInvoicingRuleMaxAmount].Value = base.Properties[PropertyNameRuntimeProjectInvoicingRuleMaxAmount].Value;

			if (!invoicingRule.SaveAndClose())
			{
				throw new InvalidOperationException("Project invoicing rule has not been created");
			}
			// The runtime id is stored only after a successful save, so a failed create leaves
			// RuleId at zero and a later save tries again.
			base.Properties[PropertyNameRuntimeProjectInvoicingRuleID].Value = invoicingRule.ID;
		}

		/// <summary>
		/// Updates an existing invoicing rule to store new Runtime_ProjectInvoicingRule_MaxAmount value, but doesn't save parent item
		/// </summary>
		public void UpdateRule()
		{
			if (m_OwnerId == 0)
			{
				throw new InvalidOperationException("Project invoicing rule cannot be updated without a valid owner id");
			}
			if (RuleId == 0)
			{
				throw new InvalidOperationException("Project invoicing rule should exist to be updated");
			}

			// The finally block closes the rule item when opening succeeded but it was not closed
			// by SaveAndClose, for example because an exception was thrown.
			OblaTec.BW2Browser.BusinessObjects.BusinessItem invoicingRule = null;
			try
			{
				invoicingRule = base.Portal.OpenItem(RuleId, base.Portal.GetItemIDbyGUID(OidInvoicingRule), OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
				invoicingRule.Properties[PropertyNameInvoicingRuleMaxAmount].Value = base.Properties[PropertyNameRuntimeProjectInvoicingRuleMaxAmount].Value;

				invoicingRule.SaveAndClose();
			}
			finally
			{
				if (invoicingRule != null && !invoicingRule.IsClosed)
				{
					invoicingRule.Close();
				}
			}
		}

		/// <summary>
		/// Detaches from the parent's AfterSave so a disposed item is not called on later saves.
		/// </summary>
		protected override void OnDispose()
		{
			base.OnDispose();

			if (base.Parent != null)
			{
				base.Parent.AfterSave -= Parent_AfterSave;
			}
		}

		#endregion Methods

		#endregion Private Interface
	}

	#endregion InvoicingRuleSettings

	#region ProjectInvoicing

	public class ProjectInvoicing : BusinessSuite.Projects.IProjectInvoicing
	{
		public void ExecutePeriodicalInvoicing(BusinessSuite.Projects.ProjectBase biProject)
		{
			// Invoices built by InvoiceGenerator are queued on the shared script and committed
			// together by Execute. Progress is reported only afterwards, with the invoiced count,
			// an upper bound of zero and empty text.
			using (OblaTec.BW2Browser.Database.DBScript transScript = biProject.Portal.CreateDBScript())
			{
				transScript.AddBeginTransaction();
				transScript.AddCommitAllTransactionsOnExecute();
				InvoiceGenerator invoiceGenerator = new InvoiceGenerator(biProject, transScript);
				int invoicedItems = invoiceGenerator.CreateInvoicesForProject();

				transScript.Execute();

				ReportProgress(invoicedItems, 0, "");
			}
		}

		/// <summary>
		/// Private event behind the explicit interface event, so subscribers attach only through
		/// IProjectInvoicing.
		/// </summary>
		private event EventHandler<ProgressEventArgs> ProgressChanged;

		event EventHandler<ProgressEventArgs> BusinessSuite.Projects.IProjectInvoicing.OnProgressChanged
		{
			add { ProgressChanged += value; }
			remove { ProgressChanged -= value; }
		}

		/// <summary>
		/// Does nothing when no handler is attached.
		/// </summary>
		public void ReportProgress(int current, int upperBound, string text)
		{
			if (ProgressChanged != null)
			{
				ProgressChanged(this, new ProgressEventArgs(current, upperBound, text));
			}
		}
	}

	#endregion ProjectInvoicing
}
