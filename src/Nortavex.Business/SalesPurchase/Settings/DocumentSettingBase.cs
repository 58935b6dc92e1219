/*
 * Controls which fields of a document setting can be edited, based on the selected document type
 * dimension. Property names are built from a prefix supplied by the subclass plus fixed suffixes.
 * On creation, when the item is set read-only, and whenever the document type changes, the payment
 * part report and delivery type fields are made read-only and cleared if the type's flags disallow
 * them. A validation rule also forbids the web link delivery type when the type does not allow it.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using static Nortavex.Business.Constants.Sales;
using Nortavex.Utils;

namespace Nortavex.Business.SalesPurchase.Settings
{
    public abstract class DocumentSettingBase : BusinessSuiteBase
    {
        private const string PaymentPartReportPropertyNamePostfix = "DocumentSetting_DepSlip_Report_ID";
        private const string DocumentTypePropertyNamePostfix = "DocumentSetting_DocumentType_Dimension_ID";
        private const string DeliveryTypePropertyNamePostfix = "DocumentSetting_DeliveryType_Dimension_ID";

        /// <summary>
        /// Used only when no document type is selected; subclasses can change it by overriding
        /// ParentAllowsPaymentPartReport.
        /// </summary>
        private const bool DefaultParentAllowsPaymentPartReport = false;

        protected abstract string GetPropertyNamePrefix();

        protected override void OnCreate()
        {
            base.OnCreate();
            RestrictPropertiesByDocumentType();
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            // Only a change to the document type property re-evaluates the restrictions, and the
            // prefix must match the subclass's property names.
            if (sender.Name.Equals(GetPropertyNamePrefix() + DocumentTypePropertyNamePostfix))
            {
                RestrictPropertiesByDocumentType();
            }
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            // The restrictions are recomputed after the base read-only handling has run.
            RestrictPropertiesByDocumentType();
        }

        private void RestrictPropertiesByDocumentType()
        {
            SetPaymentPartReportPropertyState();
            SetDeliveryTypePropertyState();
            SetWeblinkValueDeliveryTypePropertyState();
        }

        protected void SetPaymentPartReportPropertyState()
        {
            var parentAllows = ParentAllowsPaymentPartReport();
            RestrictPropertyByDocumentType(parentAllows, PaymentPartReportPropertyNamePostfix,
                "Dimension_CustomBit01");
        }

        private void SetDeliveryTypePropertyState()
        {
            // Delivery type is read-only while no document type is selected; a type enables it
            // only when its second custom bit is set.
            RestrictPropertyByDocumentType(false, DeliveryTypePropertyNamePostfix,
                "Dimension_CustomBit02");
        }

        private void SetWeblinkValueDeliveryTypePropertyState()
        {
            var isAllowedDocumentType = true;
            var documentTypeDimensionId = Properties[GetPropertyNamePrefix() + DocumentTypePropertyNamePostfix]
                .ValueAsInt64;
            // With no document type selected, every delivery type is allowed, web link included.
            if (documentTypeDimensionId != 0)
            {
                isAllowedDocumentType =
                    Portal.Cache.GetItemBoolean(documentTypeDimensionId, "[{Dimension_CustomBit03}]");
            }

            var deliveryTypeDimensionPropertyName = GetPropertyNamePrefix() + DeliveryTypePropertyNamePostfix;
            if (isAllowedDocumentType)
            {
                // The rule is cleared here because it stays on the property between calls and
                // would otherwise keep an earlier web link restriction.
                Properties[deliveryTypeDimensionPropertyName].UserValidationRuleSQL = string.Empty;
                return;
            }

            // Example: if web links are disallowed and the delivery type currently holds the web
            // link dimension, the rule excludes that id and the value is reset to 0.
            Properties[deliveryTypeDimensionPropertyName].UserValidationRuleSQL =
                $"Dimension_ID <> {Constants.Sales.Dimensions.InvoiceDeliveryTypeWeblink.Id}";
            if (Properties[deliveryTypeDimensionPropertyName].ValueAsInt64 ==
                Constants.Sales.Dimensions.InvoiceDeliveryTypeWeblink.Id)
            {
                Properties[deliveryTypeDimensionPropertyName].Value = 0;
            }
        }

        private void RestrictPropertyByDocumentType(bool defaultPropertyAllowed, string propertyNamePostfix,
            string controllingDocumentDimensionFieldName)
        {
            var isDocumentTypeAllowed = defaultPropertyAllowed;
            var documentTypeDimensionId = Properties[GetPropertyNamePrefix() + DocumentTypePropertyNamePostfix]
                .ValueAsInt64;
            // The flag is read from the type dimension field named by the caller, for example
            // [{Dimension_CustomBit01}] for the payment part report.
            if (documentTypeDimensionId != 0)
            {
                isDocumentTypeAllowed =
                    Portal.Cache.GetItemBoolean(documentTypeDimensionId,
                        "[{" + controllingDocumentDimensionFieldName + "}]");
            }

            var propertyName = GetPropertyNamePrefix() + propertyNamePostfix;
            Properties[propertyName].ReadOnly = !isDocumentTypeAllowed;
            // A disallowed property is cleared only when it holds a value, so an empty field is
            // left untouched.
            if (!isDocumentTypeAllowed && !Properties[propertyName].IsEmpty)
            {
                Properties[propertyName].ManagedValue = null;
            }
        }

        /// <summary>
        /// Returns false unless overridden; the result matters only while no document type is
        /// selected.
        /// </summary>
        protected virtual bool ParentAllowsPaymentPartReport()
        {
            return DefaultParentAllowsPaymentPartReport;
        }
    }
}
