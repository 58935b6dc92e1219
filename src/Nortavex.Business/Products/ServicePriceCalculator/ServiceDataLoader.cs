/*
 * Gathers the data for a service price calculation. It builds named SQL queries from the
 * parameters, runs them in one portal call and maps the resulting tables into a
 * ServicePriceCalculatorSource. Load returns null when product, currency or project is zero. The
 * table-name constants tie each query to its result table. Subclasses can change validation,
 * queries or mapping through the virtual methods, and use the two hooks to edit the query
 * dictionary before execution or adjust the result afterwards.
 */
#region using Directives

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;

#endregion

namespace Nortavex.Business.Products.ServicePriceCalculator
{
    public class ServiceDataLoader : IServiceDataLoader
    {
        protected readonly Portal portal;

        protected const string AccountsTable = "AccountsTable";
        protected const string ProjectPricesTable = "ProjectPricesTable";
        protected const string PersonnelProductsTable = "PersonnelProductsTable";
        protected const string TeamProductsTable = "TeamProductsTable";
        protected const string PricePerUnitsTable = "PricePerUnitsTable";
        protected const string WorkCostsTable = "WorkCostsTable";
        protected const string ProjectsTable = "ProjectsTable";

        public ServiceDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        public ServicePriceCalculatorSource Load(ServicePriceCalculatorParameters parameters)
        {
            if (!IsParametersValid(parameters))
            {
                // ServicePriceCalculator.Calculate turns this null into an empty ServicePriceInfo.
                return null;
            }

            var sqlByTableName = GetSqlQueries(parameters);

            // Runs before execution, so an override can add, remove or replace queries in the
            // dictionary.
            OnBeforeGetData(parameters, sqlByTableName);

            // Results are read back below by the same keys used in the query dictionary.
            var tables = portal.GetTables(sqlByTableName);
            var result = GetData(tables, parameters);

            OnAfterGetData(result, tables, parameters);
            return result;
        }

        protected virtual bool IsParametersValid(ServicePriceCalculatorParameters parameters)
        {
            // EmployeeId, AccountId and Date are not required here.
            return (parameters.ProductId != 0) &&
                   (parameters.CurrencyId != 0) && 
                   (parameters.ProjectId != 0);
        }

        protected virtual Dictionary<string, string> GetSqlQueries(ServicePriceCalculatorParameters parameters)
        {
            var sqlByTableName = new Dictionary<string, string>();

            // An unset date (DateTime.MinValue) means today. The date is used only by the
            // work-cost query.
            var orderDate = (parameters.Date == DateTime.MinValue ? DateTime.Today : parameters.Date);
            // The account query is added only when an account is given, so GetData must check that
            // its table exists.
            if (parameters.AccountId != 0)
            {
                sqlByTableName.Add(AccountsTable, $@"SELECT Account_Sales_PrizeGroup_Dimension_ID 
FROM terpAccounts 
WHERE Account_ID={parameters.AccountId}");
            }

            // Reads positive project-term special prices. A NULL personnel or product column acts
            // as a wildcard, so one query returns product-and-personnel, personnel-only and
            // product-only prices together.
            sqlByTableName.Add(ProjectPricesTable, $@"SELECT ProjectPersonnel_SpecialPrize, ProjectPersonnel_Personnel_ID,  ProjectPersonnel_Product_ID
FROM terpProjectsPersonnels 
WHERE ProjectPersonnel_Project_ID = {parameters.ProjectId} 
AND ProjectPersonnel_BOID = {Constants.Projects.Objects.ProjectTerms.Id}
 AND ProjectPersonnel_SpecialPrize > 0
 AND (ProjectPersonnel_Personnel_ID = {parameters.EmployeeId} OR ProjectPersonnel_Personnel_ID IS NULL)
AND (ProjectPersonnel_Product_ID = {parameters.ProductId} OR ProjectPersonnel_Product_ID IS NULL)
");

            sqlByTableName.Add(PersonnelProductsTable, $@"SELECT PersonnelProduct_Prize01, PersonnelProduct_Prize02, PersonnelProduct_Prize03, PersonnelProduct_Prize04, PersonnelProduct_Prize05, PersonnelProduct_Currency_ID 
FROM terpPersonnelsProducts 
WHERE PersonnelProduct_Personnel_ID = {parameters.EmployeeId} 
AND PersonnelProduct_Product_ID = {parameters.ProductId} 
AND PersonnelProduct_UseSpecialPrize = 1");

            // Same columns as the employee query, but for personnel IDs that are teams the
            // employee leads (Team_Personnel_ID) or belongs to as a member.
            sqlByTableName.Add(TeamProductsTable, $@"SELECT PersonnelProduct_Prize01, PersonnelProduct_Prize02, PersonnelProduct_Prize03, PersonnelProduct_Prize04, PersonnelProduct_Prize05, PersonnelProduct_Currency_ID
FROM terpPersonnelsProducts 
WHERE PersonnelProduct_Personnel_ID IN
    (SELECT Team_ID 
    FROM terpTeams 
    WHERE Team_Personnel_ID = {parameters.EmployeeId} 
    OR EXISTS
        (SELECT TeamMember_ID 
        FROM terpTeamsMembers 
        WHERE TeamMember_Team_ID = Team_ID 
        AND TeamMember_Personnel_ID = {parameters.EmployeeId})
    ) 
AND PersonnelProduct_Product_ID = {parameters.ProductId} 
AND PersonnelProduct_UseSpecialPrize = 1");

            sqlByTableName.Add(PricePerUnitsTable, $@"SELECT ProductVariantPrize_SalesPrizeDimension, ProductVariantPrize_PurchasePrizeDimension 
FROM terpProductsVariantsPrizes 
WHERE ProductVariantPrize_ID = {parameters.ProductId} ");

            sqlByTableName.Add(ProjectsTable, $@"SELECT Project_Company_ID, Project_PrizeGroup_Dimension_ID 
FROM terpProjects  
WHERE terpProjects.Project_ID = {parameters.ProjectId}");

            // The work-cost query runs only for products in the service products group, so
            // WorkCostsTable is otherwise absent.
            if (Constants.Products.Groups.ServiceProducts.IsMember(portal.GetItemBOID(parameters.ProductId)))
            {
                // Takes the newest calendar entry starting on or before the order date. For
                // example, entries starting on days 1 and 60 with an order date of day 40 yield
                // day 1's cost.
                sqlByTableName.Add(WorkCostsTable, $@"SELECT TOP 1 ItemWorkCalendar_CostPrize 
FROM terpItemsWorkCalendars 
WHERE ItemWorkCalendar_Item_ID =  {parameters.EmployeeId}
AND ItemWorkCalendar_DateStart <= {BusinessProperty.GetTimeStamp(orderDate, Microsoft.VisualBasic.DateFormat.ShortDate)} 
ORDER BY ItemWorkCalendar_DateStart DESC");
            }
            return sqlByTableName;
        }

        protected virtual ServicePriceCalculatorSource GetData(IDictionary<string, Table> tables, ServicePriceCalculatorParameters parameters)
        {
            var result = new ServicePriceCalculatorSource
            {
                ProjectPrices = LoadProjectPrices(tables[ProjectPricesTable]),
                CompanyId = tables[ProjectsTable].GetValueAsInt64(0, "Project_Company_ID")
            };

            // The account table may be missing (no account given) or empty (account not found). In
            // both cases PriceGroupNumber keeps its default.
            if (tables.ContainsKey(AccountsTable) && tables[AccountsTable].RowCount > 0)
            {
                var priceGroupId = tables[AccountsTable].GetValueAsInt64(0, "Account_Sales_PrizeGroup_Dimension_ID");
                // The price group dimension's short text is parsed as a number, so a short text of
                // "3" gives group 3. Convert.ToInt32 throws if the text is not numeric.
                result.PriceGroupNumber = (PriceGroupNumber)(priceGroupId != 0 ? Convert.ToInt32(portal.Cache.GetItemTextShort(priceGroupId)) : (int)default(PriceGroupNumber));
            }

            var projectPriceGroupId = tables[ProjectsTable].GetValueAsInt64(0, "Project_PrizeGroup_Dimension_ID");
            // The project group is resolved the same way but kept as a plain int. An ID of 0 gives
            // the enum default's numeric value.
            result.ProjectPriceGroupNumber = projectPriceGroupId != 0 ? Convert.ToInt32(portal.Cache.GetItemTextShort(projectPriceGroupId)) : (int)default(PriceGroupNumber);

            // Employee prices come first in the sequence, followed by team prices.
            result.Prices = LoadPrices(tables[PersonnelProductsTable], ServicePriceType.Employee)
                .Concat(LoadPrices(tables[TeamProductsTable], ServicePriceType.Team));

            result.PricePerProductUnits = tables[PricePerUnitsTable].GetValueAsInt32(0, "ProductVariantPrize_SalesPrizeDimension");
            result.CostsPerProductUnits = tables[PricePerUnitsTable].GetValueAsInt32(0, "ProductVariantPrize_PurchasePrizeDimension");

            // Present only when the product is a service product, so WorkCost otherwise stays
            // unset.
            if (tables.TryGetValue(WorkCostsTable, out Table t))
            {
                result.WorkCost = GetWorkCost(t);
            }
            
            return result;
        }

        protected virtual ServicePriceData GetWorkCost(Table t)
        {
            // No calendar entry on or before the date yields null instead of a zero cost.
            if (t.RowCount == 0)
            {
                return null;
            }
            
            return new ServicePriceData
            {
                CurrencyId = ContainerFactory.GetItem<ICurrencyCalculator>().BaseCurrency.Id,
                Price = t.GetValueAsDecimal(0, "ItemWorkCalendar_CostPrize"),
            };
        }

        protected virtual IEnumerable<ProjectPriceInfo> LoadProjectPrices(Table t)
        {
            var result = new List<ProjectPriceInfo>();
            for (var i = 0; i < t.RowCount; i++)
            {
                result.Add(new ProjectPriceInfo
                {
                    PersonnelId = t.GetValueAsInt64(i, "ProjectPersonnel_Personnel_ID"),
                    ProductId = t.GetValueAsInt64(i, "ProjectPersonnel_Product_ID"),
                    Price = t.GetValueAsDecimal(i, "ProjectPersonnel_SpecialPrize"),
                });
            }
            return result;
        }


        protected virtual IEnumerable<ServicePriceData> LoadPrices(Table t, ServicePriceType priceType)
        {
            var result = new List<ServicePriceData>();
            for (var i = 0; i < t.RowCount; i++)
            {
                var currencyId = t.GetValueAsInt64(i, "PersonnelProduct_Currency_ID");
                // j runs 1 to 5, matching columns Prize01 to Prize05, and each positive level
                // becomes an entry for group j. A row with Prize01 = 50 and Prize03 = 70 gives two
                // entries, for groups 1 and 3.
                for (var j = 1; j < 6; j++)
                {
                    var price = t.GetValueAsDecimal(i, $"PersonnelProduct_Prize0{j}");
                    if (price > decimal.Zero)
                    {
                        result.Add(new ServicePriceData
                        {
                            PriceType = priceType,
                            CurrencyId = currencyId,
                            Price = price,
                            GroupNumber = (PriceGroupNumber)j,
                        });
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Both hooks do nothing here and exist only for overrides.
        /// </summary>
        protected virtual void OnBeforeGetData(ServicePriceCalculatorParameters parameters, Dictionary<string, string> sqls)
        {
        }

        protected virtual void OnAfterGetData(ServicePriceCalculatorSource result, IDictionary<string, Table>  tables, ServicePriceCalculatorParameters parameters)
        {
        }
    }
}
