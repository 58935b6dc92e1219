Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("OblaTec.BW2Browser.Skin.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerBackground() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerBackground", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonC_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonC_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonL() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonL", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonL_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonL_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonNextActiveR_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonNextActiveR_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonNextInActiveR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonNextInActiveR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonNextInActiveR_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonNextInActiveR_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonPrevActiveL_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonPrevActiveL_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonPrevInActiveL() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonPrevInActiveL", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonPrevInActiveL_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonPrevInActiveL_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExplorerButtonR_N() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExplorerButtonR_N", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property InactiveFormEffect() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("InactiveFormEffect", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_h() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_h", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_h_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_h_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_h_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_h_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_h_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_h_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_p() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_p", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_p_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_p_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_p_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_p_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemadditionalbutton_p_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemadditionalbutton_p_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_c_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_c_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_c_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_c_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_c_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_c_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_h_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_h_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_h_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_h_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_h_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_h_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_p_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_p_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_p_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_p_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemc_p_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemc_p_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemdropdownbutton() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemdropdownbutton", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemdropdownbutton_d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemdropdownbutton_d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemdropdownbutton_h() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemdropdownbutton_h", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemdropdownbutton_p() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemdropdownbutton_p", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_c_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_c_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_c_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_c_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_c_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_c_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_h_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_h_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_h_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_h_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_h_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_h_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_p_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_p_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_p_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_p_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuiteml_p_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuiteml_p_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_c_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_c_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_c_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_c_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_c_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_c_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_h_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_h_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_h_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_h_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_h_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_h_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_p_andfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_p_andfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_p_filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_p_filter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property menuitemr_p_orfilter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("menuitemr_p_orfilter", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterbottomhover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterbottomhover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterbottomnormal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterbottomnormal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterbottompressed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterbottompressed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterlefthover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterlefthover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterleftnormal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterleftnormal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterleftpressed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterleftpressed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterrighthover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterrighthover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterrightnormal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterrightnormal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splitterrightpressed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splitterrightpressed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splittertophover() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splittertophover", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splittertopnormal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splittertopnormal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splittertoppressed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splittertoppressed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBackgroundC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBackgroundC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBackgroundL() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBackgroundL", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBackgroundR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBackgroundR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBoardC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBoardC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBoardL() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBoardL", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StartBarBoardR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartBarBoardR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property tagcrossbutton() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tagcrossbutton", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property tagcrossbutton_h() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tagcrossbutton_h", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property titlebarbuttoncascade() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("titlebarbuttoncascade", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property titlebarbuttoncross() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("titlebarbuttoncross", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property titlebarbuttonmaximize() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("titlebarbuttonmaximize", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property titlebarbuttonminimize() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("titlebarbuttonminimize", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property titlebarbuttonpin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("titlebarbuttonpin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
