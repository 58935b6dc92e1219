/*
 * Windows Forms control that hosts, through an ElementHost, a WPF grid holding a Workflow
 * Foundation designer for XAML stored in a business item property. m_IsInstance picks the layout:
 * definition mode shows a toolbox, the designer canvas and the property inspector, while instance
 * mode shows the canvas beside a panel of saved variables and exception text and highlights the
 * last executed activity. Configuration comes from the layout stream, whose final PropertyName
 * assignment triggers LoadContent. Before the item's save check, the designer's XAML is flushed
 * back into the property, and UpdateControl reloads the designer when the property text differs.
 */
using System;
using System.IO;
using System.Linq;
using System.Drawing;
using System.Windows;
using System.Reflection;
using System.Windows.Controls;
using System.ComponentModel;
using System.Activities;
using System.Activities.Debugger;
using System.Collections.Generic;
using System.Activities.Presentation;
using System.Activities.Presentation.Debug;
using System.Activities.Presentation.View;
using System.Activities.Statements;
using System.Runtime.DurableInstancing;
using System.Windows.Forms.Integration;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.BusinessObjects;
using System.Activities.Presentation.Services;
using System.Activities.Core.Presentation;
using System.Activities.Presentation.Toolbox;
using System.Windows.Controls;
using System.Windows.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Linq;

namespace Nortavex.Workflows.Controls.WorkflowActivity
{
    [DesignerCategory("DataControls")]
    public class WorkflowActivityControl : WindowsWrapperControl, IPropertyControl, ICaptionControl
    {
        /// <summary>
        /// Written first to the layout stream and read back first; no code branches on its value.
        /// </summary>
        private byte m_Version = 1;
        /// <summary>
        /// Root WPF panel under the ElementHost; LoadContent fills its columns and children.
        /// </summary>
        private Grid _grid;
        /// <summary>
        /// Replaced by a fresh instance in InitDesigner when UpdateControl reloads; LoadContent
        /// then puts the new View into the grid.
        /// </summary>
        private WorkflowDesigner _wd;
        /// <summary>
        /// Wraps the container's business item; InitDesigner stores it in each new designer's
        /// context items.
        /// </summary>
        private ContextBusinessItem _cbi;
        /// <summary>
        /// True selects the read-only instance view, false the definition editor; set from the
        /// layout stream or from the IsInstance edit property.
        /// </summary>
        bool m_IsInstance;

        public WorkflowActivityControl(ControlContainer c)
            : base(c)
        {
            EditItemGUID = "84451360-6560-4769-a52d-0ecc5c0ba153";
            // Hooks the business item's save check so the designer's XAML is copied into the
            // property first.
            c.BusinessItem.BeforeCheckSave += new BusinessItem.BeforeCheckSaveEventHandler(BusinessItem_BeforeCheckSave);
            DesignerMetadata dm = new DesignerMetadata();
            // Registers the standard designers for the built-in activities; without it those
            // activities appear in generic designer boxes.
            dm.Register();

            _grid = new Grid();
            _cbi = new ContextBusinessItem();
            _cbi.BusinessItem = Container.BusinessItem;

            // _cbi must already hold the business item, because InitDesigner places it into the
            // new designer's context.
            InitDesigner();

            ElementHost eh = new ElementHost();
            eh.Child = _grid;

            SetInnerControl(eh);
        }

        /// <summary>
        /// Builds a new designer and points DebuggerService at its debug view. The grid is not
        /// touched, so LoadContent has to run afterwards to show the new view.
        /// </summary>
        private void InitDesigner()
        {
            _wd = new WorkflowDesigner();
            DebuggerService = _wd.DebugManagerView;
            _wd.Context.Items.SetValue(_cbi);
        }

        /// <summary>
        /// Cancel is never set, so this handler only copies the XAML and never stops the save.
        /// </summary>
        private void BusinessItem_BeforeCheckSave(BusinessItem sender, ref bool Cancel)
        {
            SaveWorkflowActivityDefinition();
        }

        private void SaveWorkflowActivityDefinition()
        {
            if (Container.BusinessItem != null && Container.BusinessItem.Properties.Exists(m_PropName))
            {
                // Flush writes pending designer edits into Text; without it the latest changes
                // could be missing from the saved XAML.
                _wd.Flush();
                string xaml = _wd.Text;
                Container.BusinessItem.Properties[m_PropName].Value = xaml;
            }
        }

        /// <summary>
        /// Set by InitDesigner to the current designer's debug view; the instance view sends its
        /// source-location mapping here.
        /// </summary>
        public IDesignerDebugView DebuggerService { get; set; }

        public void UpdatePropertyValue()
        {
            // Same flush-and-copy steps as SaveWorkflowActivityDefinition, skipped when there is
            // no item or no such property.
            if (Container.BusinessItem != null && Container.BusinessItem.Properties.Exists(m_PropName))
            {
                _wd.Flush();
                string xaml = _wd.Text;
                Container.BusinessItem.Properties[m_PropName].Value = xaml;
            }
        }

        public void UpdateControl()
        {
            // Reloads only when the designer's XAML differs from the stored text; equal texts
            // leave the current designer, its selection and its layout untouched.
            string currentWdText = _wd.Text;
            string itemWdText = Container.BusinessItem.Properties[m_PropName].Value.ToString();
            if (!currentWdText.Equals(itemWdText))
            {
                // Text set here goes to the designer about to be replaced; LoadContent(true) then
                // sets the new designer's Text from the property again.
                _wd.Text = Container.BusinessItem.Properties[m_PropName].Value.ToString();
                InitDesigner();
                LoadContent(true);
            }
        }

        /// <summary>
        /// Name of the property holding the workflow XAML; while it is empty, LoadContent does
        /// nothing.
        /// </summary>
        private string m_PropName = "";
        /// <summary>
        /// Names of the instance-mode properties: last executed activity id, serialized variables,
        /// exception text and status code. The editor accepts an empty name as well as an existing
        /// one.
        /// </summary>
        private string m_ActivityPropName = "";
        private string m_VariablesPropName = "";
        private string m_ExceptionPropName = "";
        private string m_StatusPropName = "";
        
        /// <summary>
        /// Builds a Statements category from a fixed list of built-in activities, then one category
        /// per namespace for the public, concrete Activity subclasses found among the application's
        /// business item types.
        /// </summary>
        private ToolboxControl GetToolboxControl()
        {
            ToolboxControl tc = new ToolboxControl();

            var statementsCategory = new ToolboxCategory("Statements");
            var statementActivityTypes = new List<Type>
            {
                typeof(Sequence),
                typeof(Flowchart),
                typeof(StateMachine),
                typeof(System.Activities.Statements.State),
                typeof(FinalState),
                typeof(Assign),
                typeof(If),
                typeof(While),
                typeof(DoWhile),
                typeof(Parallel),
                typeof(Throw),
                typeof(Switch<>)
            };
            foreach (Type activityType in statementActivityTypes)
	        {
                // Splits camel case and lower-cases the result, then upper-cases the first
                // character: "DoWhile" gives "do While", then "do while", then "Do while". The
                // name of typeof(Switch<>) is "Switch`1", which ends as "Switch`1".
                string readableName = Regex.Replace(activityType.Name, "([a-z])([A-Z])", "$1 $2").ToLower(CultureInfo.InvariantCulture);
                readableName = readableName.First().ToString().ToUpper(CultureInfo.InvariantCulture) + string.Join("", readableName.Skip(1)).ToLower(CultureInfo.InvariantCulture);
                // Identifies the activity by full type name and assembly name, with no bitmap
                // name, and shows readableName.
                var toolItem = new ToolboxItemWrapper(activityType.FullName, activityType.Assembly.FullName, null, readableName);
        	    statementsCategory.Add(toolItem);
	        }
            tc.Categories.Add(statementsCategory);

            var items = Portal.CurrentInstance.Application.BusinessItems().GetTypes();
            var possibleActivityTypes =
                    from t in items
                    where t.IsClass && t.IsSubclassOf(typeof(Activity)) && !t.IsAbstract & t.IsPublic
                    select t;

            var categories = new Dictionary<string, ToolboxCategory>();

            possibleActivityTypes.ToList().ForEach(t =>
                {
                    string readableName = Regex.Replace(t.Name, "([a-z])([A-Z])", "$1 $2").ToLower(CultureInfo.InvariantCulture);
                    readableName = readableName.First().ToString().ToUpper(CultureInfo.InvariantCulture) + string.Join("", readableName.Skip(1)).ToLower(CultureInfo.InvariantCulture);
                    var toolItem = new ToolboxItemWrapper(t.FullName, t.Assembly.FullName, null, readableName);
                    // The category is the last namespace segment, split and capitalized the same
                    // way: "X.Y.MyActivities" gives "MyActivities", then "My Activities", then "My
                    // activities".
                    string catName = t.Namespace.Split('.').Last();
                    catName = Regex.Replace(catName, "([a-z])([A-Z])", "$1 $2");
                    catName = catName.First().ToString().ToUpper(CultureInfo.InvariantCulture) + string.Join("", catName.Skip(1)).ToLower(CultureInfo.InvariantCulture);
                    // Types that share a category name are grouped into one ToolboxCategory; the
                    // categories are added after Statements in the dictionary's enumeration order.
                    if (!categories.ContainsKey(catName))
                    {
                        categories.Add(catName, new ToolboxCategory(catName));
                    }
                    categories[catName].Add(toolItem);
                });

            foreach (var category in categories)
            {
                tc.Categories.Add(category.Value);
            }

           return tc;
       }

        #region Control's Layout

        /// <summary>
        /// This function is used in the derived classes in order to offset the drawing of the control on the form. For example, if a caption is drawn that
        /// occupies some pixels from the top of the control area than this functions will return the starting top position where the actual control drawing
        /// should start. It may include the position of the control where the editing starts (for edit controls with editors) or where a button need to be 
        /// placed (calendar dates, etc).
        /// </summary>
        /// <returns>The top position (coordinate) where to start drawing the control.</returns>
        protected override int GetControlTopPosition()
        {
            int TopPos = base.GetControlTopPosition();

            // If the toolbar is visible then resize it to occupy the whole width 
            if (ToolBar != null && ToolBar.Visible == true)
            {
                int CaptionWidth = GetCaptionWidth();

                ToolBar.Position = new System.Drawing.Point(CaptionWidth, TopPos); // Start the toolbar right next to the caption
                // The toolbar fills the width beside the caption at a fixed height of 26 pixels: a
                // 500-pixel control with a 100-pixel caption gets a 400-pixel toolbar at x = 100.
                ToolBar.Size = new System.Drawing.Size(base.Size.Width - CaptionWidth, 26);

                TopPos += ToolBar.Size.Height; // position the inner control just below the toolbar
            }

            return TopPos;
        }
        #endregion


        /// <summary>
        /// Requires a non-empty m_PropName that exists on the item. update is true only for the
        /// reload from UpdateControl, where the grid already holds the previous children.
        /// </summary>
        private void LoadContent(bool update = false)
        {
            if (m_PropName != "" && Container.BusinessItem.Properties.Exists(m_PropName))
            {
                string content = (string)Container.BusinessItem.Properties[m_PropName].Value;
                _wd.Text = content;
                // Empty XAML in definition mode loads a fresh ActivityBuilder with a fixed name,
                // giving an empty activity to design. Empty XAML in instance mode loads nothing
                // and, through the conditions below, builds no layout either.
                if (content == "" && m_IsInstance == false)
                {
                    ActivityBuilder builder = new ActivityBuilder();
                    string unknownName = "Nortavex.Workflows.Extension.GeneratedActivity";
                    builder.Name = unknownName;
                    _wd.Load(builder);
                }
                else if (content != "")
                {
                    // The parameterless Load parses the Text assigned just above.
                    _wd.Load();
                }
                if (m_IsInstance == true && content != "")
                {
                    // The same XAML is parsed into a runtime activity, so activity ids stored at
                    // run time can be matched to designer elements.
                    Activity activity = WorkflowCreator.CurrentInstance.GetActivityFromXml(content);
                    var wfElementToSourceLocationMap = UpdateSourceLocationMappingInDebuggerService(activity);
                    var activityIdToWfElementMap = BuildActivityIdToWfElementMap(wfElementToSourceLocationMap);
                    // Retrieve last executed activity from database, and show it
                    if (Container.BusinessItem != null && Container.BusinessItem.Properties[m_ActivityPropName].Value.ToString().CompareTo("") != 0 && Convert.ToInt32(Container.BusinessItem.Properties[m_StatusPropName].Value) == 1)
                    {
                        string act = (string)Container.BusinessItem.Properties[m_ActivityPropName].Value;
                        _wd.DebugManagerView.CurrentLocation = wfElementToSourceLocationMap[activityIdToWfElementMap[act]];
                    }
                    // A reload clears the old children and columns first; otherwise the columns
                    // below would be added a second time.
                    if (update == true)
                    {
                        _grid.Children.Clear();
                        _grid.ColumnDefinitions.Clear();
                    }
                    // First column - Visual aspect of the activity
                    ColumnDefinition c = new ColumnDefinition();
                    // Star widths of 3 and 1 give the canvas three quarters of the width, e.g. 600
                    // of 800 pixels, with 200 for the right column.
                    c.Width = new GridLength(3,GridUnitType.Star);
                    _grid.ColumnDefinitions.Add(c);
                    // Second column - Variables
                    _grid.ColumnDefinitions.Add(new ColumnDefinition());
                    // Add Visual aspect of activity to grid
                    Grid.SetColumn(_wd.View, 0);
                    _grid.Children.Add(_wd.View);
                    // Add Variables
                    byte[] var = (byte[]) Container.BusinessItem.Properties[m_VariablesPropName].Value;
                    var rightColumn = GetRightColumnElement(var, (string)Container.BusinessItem.Properties[m_ExceptionPropName].Value);
                    Grid.SetColumn(rightColumn, 1);
                    _grid.Children.Add(rightColumn);
                    
                }
                else if(m_IsInstance == false)
                {
                    if (update == false)
                    {
                        // The first load creates three columns in a 1:4:1 ratio, so 600 pixels
                        // split into 100, 400 and 100.
                        _grid.ColumnDefinitions.Add(new ColumnDefinition());

                        ColumnDefinition c = new ColumnDefinition();
                        c.Width = new GridLength(4, GridUnitType.Star);
                        _grid.ColumnDefinitions.Add(c);
                        _grid.ColumnDefinitions.Add(new ColumnDefinition());
                    }
                    else
                    {
                        // A reload keeps the columns and removes the three children added at the
                        // end of the previous load, which must still sit at indexes 0 to 2.
                        _grid.Children.RemoveRange(0, 3);
                    }

                    var tBoxControl = GetToolboxControl();

                    Grid.SetColumn(tBoxControl, 0);
                    Grid.SetColumn(_wd.View, 1);
                    Grid.SetColumn(_wd.PropertyInspectorView, 2);
                    
                    // Columns come from Grid.SetColumn, not from insertion order; these three adds
                    // are what RemoveRange(0, 3) removes on the next reload.
                    _grid.Children.Add(_wd.PropertyInspectorView);
                    _grid.Children.Add(_wd.View);
                    _grid.Children.Add(tBoxControl);
                }
            }
        }

        /// <summary>
        /// Returns a map from runtime activities to source locations, used to find the element to
        /// highlight. The debug view receives a separate map built over the designer model itself.
        /// Without a model root, both maps stay empty and the empty view map is still sent.
        /// </summary>
        private Dictionary<object, SourceLocation> UpdateSourceLocationMappingInDebuggerService(Activity activity)
        {
            object wfTree = GetRootInstance();
            Dictionary<object, SourceLocation> sourceLocationsForSave = new Dictionary<object, SourceLocation>();
            Dictionary<object, SourceLocation> sourceLocationsForView = new Dictionary<object, SourceLocation>();
            if (wfTree != null)
            {
                // Recursively update the source location mapping for the workflow tree.
                var wfModel = this.GetRootWorkflowElement(wfTree);
                var runtimeWfElement = this.GetRootRuntimeWorkflowElement(activity);
                SourceLocationProvider.CollectMapping(runtimeWfElement, wfModel, sourceLocationsForSave, null);
                SourceLocationProvider.CollectMapping(wfModel, wfModel, sourceLocationsForView, null);
            }
            // Finally, tell DebuggerService about the source location mapping for the wfElement-to-activityId map.
            if (this.DebuggerService != null)
            {
                this.DebuggerService.UpdateSourceLocations(sourceLocationsForView);
            }
            return sourceLocationsForSave;
        }

        /// <summary>
        /// Current value of the ModelService root, or null when the designer context has no
        /// ModelService.
        /// </summary>
        private object GetRootInstance()
        {
            ModelService modelService = this._wd.Context.Services.GetService<ModelService>();
            if (modelService == null)
            {
                return null;
            }

            return modelService.Root.GetCurrentValue();
        }
        /// <summary>
        /// Find the workflow design element which represents the root element of the workflow.
        /// This the 'published' WorkflowDesigner rootDesigner instance
        /// </summary>
        private Activity GetRootWorkflowElement(object rootModelObject)
        {
            Activity wfModel;
            IDebuggableWorkflowTree tree = rootModelObject as IDebuggableWorkflowTree;
            if (tree != null)
            {
                wfModel = tree.GetWorkflowRoot();
            }
            else
            {
                wfModel = rootModelObject as Activity;
            }

            return wfModel;
        }
        /// <summary>
        /// Find the first activity of the runtime workflow that belongs to System.Activities.Statements
        /// </summary>
        private Activity GetRootRuntimeWorkflowElement(Activity workflowInstance)
        {
            Activity runtimeInstance = workflowInstance;
            // Call CacheMetadata to initialize the workflow definitions
            WorkflowInspectionServices.CacheMetadata(runtimeInstance);
            // Walks the root's direct children in order and returns the first whose type is in
            // System.Activities.Statements; e.g. children [an argument expression, a Sequence]
            // return the Sequence.
            var appenum = WorkflowInspectionServices.GetActivities(runtimeInstance).GetEnumerator();
            do
            {
                // If no activity from that namespace exists, the workflow root itself is used.
                if (!appenum.MoveNext())
                {
                    return runtimeInstance;
                }
            }
            while (appenum.Current.GetType().Namespace != "System.Activities.Statements");

            return appenum.Current;
        }

        /// <summary>
        /// Indexes each Activity key of the runtime map by its Id, such as "1.3", so the id saved
        /// in the activity property finds its runtime element; non-Activity keys are skipped.
        /// </summary>
        private Dictionary<string, Activity> BuildActivityIdToWfElementMap(Dictionary<object, SourceLocation> wfElementToSourceLocationMap)
        {
            var activityIdToWfElementMap = new Dictionary<string, Activity>();
            foreach (var keys in wfElementToSourceLocationMap.Keys)
            {
                var activity = keys as Activity;
                if (activity != null)
                {
                    activityIdToWfElementMap.Add(activity.Id, activity);
                }
            }
            return activityIdToWfElementMap;
        }

        /// <summary>
        /// The blob is a run of length-prefixed string pairs as BinaryReader.ReadString reads them,
        /// name then value, until the stream ends. Names ending in "_ID" have their value parsed as
        /// a long and replaced by the cached item text: "Customer_ID" with "42" shows the text for
        /// item 42.
        /// </summary>
        private UIElement GetVariablesDisplayElement(byte[] data)
        {
            // Can be null if we have an exception
            if(data == null)
            {
                return new ListView();
            }
            MemoryStream stream = new MemoryStream(data);
            BinaryReader br = new BinaryReader(stream);

            GridView view = new GridView();
            GridViewColumn col = new GridViewColumn();
            col.Header = "Name";
            // Each row is a KeyValuePair, so the columns bind to its Key and Value properties.
            col.DisplayMemberBinding = new Binding("Key");
            col.Width = 200;
            view.Columns.Add(col);

            col = new GridViewColumn();
            col.Header = "Value";
            col.DisplayMemberBinding = new Binding("Value");
            col.Width = 200;
            view.Columns.Add(col);

            var listView = new ListView();
            listView.View = view;

            while (stream.Position != stream.Length)
            {
                string key = br.ReadString();
                string value = br.ReadString();
                if (key.EndsWith("_ID"))
                {
                    Int64 id = Convert.ToInt64(value);
                    value = Portal.CurrentInstance.Cache.GetItemTextMedium(id);
                }
                listView.Items.Add(new KeyValuePair<string, string>(key, value));
            }

            return listView;
        }

        private UIElement GetExceptionDisplayElement(string exceptionString)
        {
            TextBox textBox = new TextBox();
            textBox.Text = exceptionString;
            textBox.IsReadOnly = true;
            return textBox;
        }

        private UIElement GetRightColumnElement(byte[] data, string exceptionString)
        {
            var variablesDisplay = GetVariablesDisplayElement(data);
            // With exception text, the panel is two equal rows, with the variables above the
            // read-only exception box; a null string also takes this branch. Only an empty string
            // returns the variables list alone.
            if (exceptionString != "")
            {
                Grid grid = new Grid();
                grid.RowDefinitions.Add(new RowDefinition());
                grid.RowDefinitions.Add(new RowDefinition());
                var exceptionDisplay = GetExceptionDisplayElement(exceptionString);
                Grid.SetRow(variablesDisplay, 0);
                Grid.SetRow(exceptionDisplay, 1);
                grid.Children.Add(variablesDisplay);
                grid.Children.Add(exceptionDisplay);
                return grid;
            }
            else
            {
                return variablesDisplay;
            }
        }

        /// <summary>
        /// Fields are read in the exact order OnGetLayoutStream writes them. PropertyName comes
        /// last and goes through its setter, so LoadContent runs only after m_IsInstance and the
        /// other property names are known. Any read failure is rethrown as a BW2Exception.
        /// </summary>
        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader)
        {
            try
            {
                m_Version = Reader.ReadByte();
                m_IsInstance = Reader.ReadBoolean();
                m_ActivityPropName = Reader.ReadString();
                m_VariablesPropName = Reader.ReadString();
                m_ExceptionPropName = Reader.ReadString();
                m_StatusPropName = Reader.ReadString();
                PropertyName = Reader.ReadString();

                if (ToolBar != null)
                {
                    // Hides the toolbar, so GetControlTopPosition then adds no toolbar offset.
                    ToolBar.Visible = false;
                }
            }
            catch (Exception e)
            {
                throw new BW2Exception("Workflow Activity Exception", e);
            }
        }

        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
        {
            // The order must match OnSetLayoutStream, which reads these values back in this
            // sequence.
            Writer.Write(m_Version);
            Writer.Write(m_IsInstance);
            Writer.Write(m_ActivityPropName);
            Writer.Write(m_VariablesPropName);
            Writer.Write(m_ExceptionPropName);
            Writer.Write(m_StatusPropName);
            Writer.Write(PropertyName);
        }

        /// <summary>
        /// PropertyName is accepted only if the property exists, and it is stored in m_PropName
        /// directly, bypassing the setter, so no reload happens here. The other names also accept
        /// an empty string. Unknown names are ignored.
        /// </summary>
        protected override void OnEditPropertyChanged(ref BusinessItem EditItem, string Name, object NewValue)
        {
            base.OnEditPropertyChanged(ref EditItem, Name, NewValue);

            switch (Name)
            {
                case "PropertyName":
                    {
                        string _NewValue = (String)NewValue;

                        if (Container.BusinessItem.Properties.Exists(_NewValue))
                        {
                            m_PropName = _NewValue;
                        }
                    } break;
                case "ActivityPropertyName":
                    {
                        string _NewValue = (string)NewValue;

                        if (Container.BusinessItem.Properties.Exists(_NewValue) || _NewValue == "")
                        {
                            m_ActivityPropName = _NewValue;
                        }
                    } break;
                case "VariablesPropertyName":
                    {
                        string _NewValue = (string)NewValue;
                        
                        if (Container.BusinessItem.Properties.Exists(_NewValue) || _NewValue == "")
                        {
                            m_VariablesPropName = _NewValue;
                        }
                    } break;
                case "StatusPropertyName":
                    {
                        string _NewValue = (string)NewValue;
                        if (Container.BusinessItem.Properties.Exists(_NewValue) || _NewValue == "")
                        {
                            m_StatusPropName = _NewValue;
                        }
                    } break;
                case "ExceptionPropertyName":
                    {
                        string _NewValue = (string)NewValue;
                        if (Container.BusinessItem.Properties.Exists(_NewValue) || _NewValue == "")
                        {
                            m_ExceptionPropName = _NewValue;
                        }
                    } break;
                case "IsInstance":
                    {
                        // Changes the mode for the next LoadContent; the current layout is not
                        // rebuilt here.
                        m_IsInstance = (bool)NewValue;
                    } break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Copies the current settings into the edit item under the same names that
        /// OnEditPropertyChanged handles.
        /// </summary>
        protected override void OnFillEditProperties(ref BusinessItem EditItem)
        {
            base.OnFillEditProperties(ref EditItem);

            EditItem.Properties["IsInstance"].Value = m_IsInstance;
            EditItem.Properties["PropertyName"].Value = m_PropName;
            EditItem.Properties["ActivityPropertyName"].Value = m_ActivityPropName;
            EditItem.Properties["VariablesPropertyName"].Value = m_VariablesPropName;
            EditItem.Properties["ExceptionPropertyName"].Value = m_ExceptionPropName;
            EditItem.Properties["StatusPropertyName"].Value = m_StatusPropName;
        }

        /// <summary>
        /// Returns an empty string, whatever m_PropName holds.
        /// </summary>
        public string ConfiguredPropertyName
        {
            get
            {
                return "";
            }
        }

        public string PropertyName
        {
            get
            {
                return m_PropName;
            }
            // Reloads only for a changed, non-empty name that exists on the item. Assigning the
            // same name again does nothing, and a missing property leaves the name stored but
            // nothing loaded.
            set
            {
                if (m_PropName != value)
                {
                    m_PropName = value;

                    if (!string.IsNullOrEmpty(m_PropName))
                    {
                        if (Container.BusinessItem.Properties.Exists(m_PropName))
                        {
                            LoadContent();
                        }
                    }
                }
            }
        }

        public bool AutoDrawCaption
        {
            get
            {
                return false;
            }
        }

        public string CaptionKey { get; set; }

        /// <summary>
        /// Starts at 1; in this class it is only stored and returned, with no effect on the layout.
        /// </summary>
        private int m_CaptionWidth = 1;

        public int CaptionWidth
        {
            get
            {
                return m_CaptionWidth;
            }
            set
            {
                m_CaptionWidth = value;
            }
        }

        private string m_CurrentCaption = "";

        public string CurrentCaption
        {
            get
            {
                return m_CurrentCaption;
            }
            set
            {
                m_CurrentCaption = value;
            }
        }
    }
}
