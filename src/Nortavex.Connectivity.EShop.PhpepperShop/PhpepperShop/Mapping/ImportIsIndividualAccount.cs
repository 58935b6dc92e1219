/*
 * Marks an imported account as individual when the shop's company field is empty, writing the flag
 * to Account_IsIndividualAccount.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.BusinessObjects;

    public class ImportIsIndividualAccount: MappingItem
    {
        public string ShopCompany { get; private set; }

        public override void Load(XElement element)
        {
            ShopCompany = LoadInArgument(element, "shopCompany", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { "Account_IsIndividualAccount" }; }
        }

        public override bool  Match(MappingItem other)
        {
 	        if(base.Match(other)) {
                return true;
            }
            // Besides the base rule, any two instances match each other whatever their
            // configuration.
            return other is ImportIsIndividualAccount;
        }

        public override void  Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            var individual = GetValue(data);
            bi.Properties["Account_IsIndividualAccount"].Value = individual;
        }

        public bool GetValue(IShopData data)
        {
            // A null or empty company gives true; any company text, even whitespace, gives false.
            return string.IsNullOrEmpty(data[ShopCompany]);
        }
    }
}
