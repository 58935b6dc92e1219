/*
 * Dispatches each enabled child of a menu item to a ribbon element chosen by the child's key, and
 * lets that element add the child to the same ribbon and menu-item collection. Reports, property
 * changes and the four relation or identifier keys have dedicated elements. Every other child goes
 * to ActionGroupElement when it has children and to PageGroupElement otherwise.
 */
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
    internal class ObjectActionsElement : RibbonElement
    {
        public ObjectActionsElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection) :
            base(owner, menuItemCollection)
        {
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            foreach (MenuItem child in mi.GetChildren())
            {
                // Disabled children are skipped entirely, together with anything below them.
                if (child.Enabled)
                {
                    RibbonElement element = null;

                    switch (child.Key)
                    {
                        case "reportsmenu":
                            element = new ReportsElement(m_RibbonControl, m_MenuItemCollection);
                            break;
                        case "propertychange":
                            element = new PropertyChangeElement(m_RibbonControl, m_MenuItemCollection);
                            break;
                        case "additionalrelations":
                        case "identifiers":
                        case "documentadditionalrelations":
                        case "documentidentifiers":
                            element = new AdditionalRelationsElement(m_RibbonControl, m_MenuItemCollection);
                            break;
                        default:
                            // A child with its own children becomes a page group of buttons; for
                            // example, an item with three leaf children yields one group with up
                            // to three buttons.
                            if (child.GetChildren() != null && child.GetChildren().Length > 0)
                            {
                                element = new ActionGroupElement(m_RibbonControl, m_MenuItemCollection);
                            }
                            else
                            {
                                element = new PageGroupElement(m_RibbonControl, m_MenuItemCollection);
                            }
                            break;
                    }
                    if (element != null)
                    {
                        element.Add(rootKey, child);
                    }
                }
            }
        }
    }
}
