// Stand-in for DevExpress.XtraEditors.Filtering (no registry serves DevExpress): the columns a
// FilterControl offers: caption, field name, value type, editor and the kind of clauses.
using System;
using System.Collections.ObjectModel;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.Filtering
{
    /// <summary>
    /// Only Generic and String exist in this stub; DevExpress also has further clause classes such
    /// as Lookup and DateTime.
    /// </summary>
    public enum FilterColumnClauseClass
    {
        Generic,
        String,
    }

    public abstract class FilterColumn
    {
        public abstract string ColumnCaption { get; }

        public abstract string FieldName { get; }

        public abstract Type ColumnType { get; }

        public abstract RepositoryItem ColumnEditor { get; }

        public abstract FilterColumnClauseClass ClauseClass { get; }

        public override string ToString() => ColumnCaption;
    }

    public class UnboundFilterColumn : FilterColumn
    {
        private readonly string caption;
        private readonly string fieldName;
        private readonly Type type;
        private readonly RepositoryItem editor;
        private readonly FilterColumnClauseClass clauseClass;

        public UnboundFilterColumn(string caption, string fieldName, Type type, RepositoryItem editor, FilterColumnClauseClass clauseClass)
        {
            this.caption = caption;
            this.fieldName = fieldName;
            this.type = type;
            this.editor = editor;
            this.clauseClass = clauseClass;
        }

        public override string ColumnCaption => caption;

        public override string FieldName => fieldName;

        public override Type ColumnType => type;

        public override RepositoryItem ColumnEditor => editor;

        public override FilterColumnClauseClass ClauseClass => clauseClass;
    }

    public class FilterColumnCollection : Collection<FilterColumn>
    {
        public event EventHandler Changed;

        protected override void InsertItem(int index, FilterColumn item)
        {
            base.InsertItem(index, item);
            Changed?.Invoke(this, EventArgs.Empty);
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            Changed?.Invoke(this, EventArgs.Empty);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            Changed?.Invoke(this, EventArgs.Empty);
        }
    }
}
