namespace Nortavex.Controls.Preview.AccountStatement
{
    using System.Windows.Forms;

    using DevExpress.XtraEditors;
    using DevExpress.XtraGrid.Columns;
    using DevExpress.XtraGrid.Views.Grid;
    using DevExpress.XtraLayout;

    /// <summary>
    ///     Представляет средство просмотра банковской выписки как список операций по лицевому счету за определенный период.
    /// </summary>
    public partial class AccountStatementControl : AccountStatementControlBase
    {
        #region Конструктор

        /// <summary>
        ///     Создает новый экземпляр <see cref="AccountStatementControl"/>
        /// </summary>
        public AccountStatementControl()
        {
            InitializeComponent();
        }

        #endregion

        #region AccountControlBase

        public override void Init(LayoutGridOptions<FinancialStatementItemModel> options)
        {
            // The base call must run first so the binding sources and grid are set up before the
            // header state is read.
            base.Init(options);
            // The designer starts the button as "˅" regardless of the group's state, so the glyph
            // is resynced here; without it the arrow could disagree with lcgGeneral.Expanded until
            // the first click.
            sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
        }

        #endregion

        #region AccountStatementControlBase

        /// <summary>
        ///     Источник данных, отображаемого элемента.
        /// </summary>
        protected override BindingSource ModelBindingSource
        {
            get { return bsModel; }
        }

        /// <summary>
        ///     Источник данных операций денежного средства по отображаемому элементу.
        /// </summary>
        protected override BindingSource ItemsBindingSource
        {
            get { return bsItems; }
        }

        /// <summary>
        ///     Макет средства просмотра.
        /// </summary>
        protected override LayoutControl LayoutControl
        {
            get { return layoutControl; }
        }

        /// <summary>
        ///     Список операций по лицевому счету, отображаемый пользователю.
        /// </summary>
        protected override GridView GridItems
        {
            get { return gvPositions; }
        }

        #endregion

        #region Методы

        /// <summary>
        ///     Устанавливает состояние свернутости / развернутости элемента управления <see cref="LayoutControlGroup"/> с общими свойствами.
        /// </summary>
        private void GeneralExpandedClick(object sender, System.EventArgs e)
        {
            // Toggles the built-in collapse of lcgGeneral from the separate header button; the
            // same glyph rule as in Init must follow so both places agree: "˄" when expanded, "˅"
            // when collapsed.
            lcgGeneral.Expanded = !lcgGeneral.Expanded;
            sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
        }

        #endregion
    }
}
