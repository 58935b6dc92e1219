/*
 * Extends the construction project import for a further file layout. Roof type code and name are
 * added to the project identifiers. Further site, area, date and region attributes are written
 * after the base project data. Accounts also get a territory from the province code and an
 * interface key from externid. Project remarks are built from every projecttext element.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class iBauConstructionProjectsGateway : ConstructionProjectsGateway
    {
        public iBauConstructionProjectsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver
            , KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
        {
        }

        protected override IEnumerable<IdentifierInfo> ParseIdentifiers(XElement project)
        {
            var identifiers = base.ParseIdentifiers(project);

            var newIdentifiers =
                ParseIdentifiers(new XElement[] { project }, "rooftype_code", "rooftype_name", Nortavex.Business.Constants.Projects.Registry.ConstructionProjectImportIdentifierGa.ValueId);

            // Union drops duplicates under the identifier type's default equality.
            return identifiers.Union(newIdentifiers);
        }

        protected override void ImportProjectData(OblaTec.BW2Browser.BusinessObjects.BusinessItem bItem
            , XElement constructionProject)
        {
            base.ImportProjectData(bItem, constructionProject);
            // These imports run after the base project data, so they are applied last.
            ImportCountryCode(bItem.Properties["Baublatt_ConstructionSite_Country_Dimension_ID"],
                constructionProject.Attribute("country_code"), constructionProject.Attribute("country_name"));
            ImportProperty(bItem.Properties["Baublatt_Construction_BGF"], constructionProject.Attribute("sitearea"));
            ImportProperty(bItem.Properties["Baublatt_Construction_GGF"], constructionProject.Attribute("basearea"));
            ImportProperty(bItem.Properties["Baublatt_Construction_StartDateCode"],
                constructionProject.Attribute("startdescr"));
            ImportProperty(bItem.Properties["Baublatt_Construction_EndDateCode"],
                constructionProject.Attribute("enddescr"));
            ImportProperty(bItem.Properties["Project_DateStart"], constructionProject.Attribute("startdate"));
            ImportProperty(bItem.Properties["Project_DateEnd"], constructionProject.Attribute("enddate"));
            // Parish and province go to the second and third site name lines as combined code and
            // name text.
            ImportCodeNameProperty(bItem, constructionProject, "parish_code", "parish_name",
                "Baublatt_ConstructionSite_Name2");
            ImportCodeNameProperty(bItem, constructionProject, "province_code", "province_name",
                "Baublatt_ConstructionSite_Name3");
        }

        static void ImportCodeNameProperty(OblaTec.BW2Browser.BusinessObjects.BusinessItem bItem, XElement constructionProject, string codeAttributeName
            , string nameAttributeName, string propertyName)
        {
            string code = constructionProject.Attribute(codeAttributeName)?.Value;
            string name = constructionProject.Attribute(nameAttributeName)?.Value;
            // A separator is added only when both parts are present: code 12 and name North give
            // 12 - North, code 12 alone gives 12, and a missing attribute counts as empty.
            string value = code + (!string.IsNullOrEmpty(code) && !string.IsNullOrEmpty(name) ? " - " : string.Empty) + name;

            // When both parts are missing or empty, the property keeps its current value.
            if (!string.IsNullOrEmpty(value))
                bItem.Properties[propertyName].Value = value;
        }

        protected override void ImportAccount(OblaTec.BW2Browser.BusinessObjects.BusinessItem bItem
            , XElement data)
        {
            base.ImportAccount(bItem, data);

            // The province code goes through SetProperty like a territory value from the file, and
            // is skipped when missing or empty.
            if (!string.IsNullOrEmpty(data.Attribute("province_code")?.Value))
                SetProperty(bItem, bItem.BusinessObject.PropertyInfos["Account_Territory_Dimension_ID"], data.Attribute("province_code").Value);

            ImportProperty(bItem.Properties["Account_InterfaceKey1"], data.Attribute("externid"));
        }

        protected override string GetProjectRemarks(XElement project)
        {
            var result = new System.Text.StringBuilder();
            // Each non-empty content attribute becomes one line, with literal <br/> tags turned
            // into line breaks. With no projecttext elements the result is an empty string, and
            // the final Trim removes the trailing newline.
            foreach (var projecttext in project.Descendants("projecttext"))
            {
                var xContent = projecttext?.Attribute("content")?.Value;
                if (!string.IsNullOrEmpty(xContent))
                {
                    xContent = xContent.Replace("<br/>", Environment.NewLine);
                    result.AppendLine(xContent);
                }
            }

            return result.ToString().Trim();
        }
    }
}
