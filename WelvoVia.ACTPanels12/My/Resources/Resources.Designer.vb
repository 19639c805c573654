Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WelvoVia.ACTPanels12.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ACTCompany() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ACTCompany", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ACTContact() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ACTContact", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ACTGroup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ACTGroup", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ACTOpportunity() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ACTOpportunity", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ArrowLeft18x18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ArrowLeft18x18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ArrowRight18x18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ArrowRight18x18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BarGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BarGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Categories() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Categories", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DailyCalendar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DailyCalendar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Delete", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Download", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ExcelExport() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExcelExport", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Help() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Help", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupDisplayProperties() As String
            Get
                Return ResourceManager.GetString("HelperPopupDisplayProperties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupDisplayPropertiesImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HelperPopupDisplayPropertiesImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupGroup() As String
            Get
                Return ResourceManager.GetString("HelperPopupGroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupGroupImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HelperPopupGroupImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupListGroup() As String
            Get
                Return ResourceManager.GetString("HelperPopupListGroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupListGroupImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HelperPopupListGroupImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupUser() As String
            Get
                Return ResourceManager.GetString("HelperPopupUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupUserImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HelperPopupUserImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property InsertRow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("InsertRow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LcdMonitor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LcdMonitor", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LineGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LineGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Mail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Mail", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MonthlyCalendar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MonthlyCalendar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MultiBar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MultiBar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MultiLine() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MultiLine", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MultiPie() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MultiPie", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Preferences() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Preferences", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Save() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Save", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SelectGroup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SelectGroup", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SelectUser() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SelectUser", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SingleBars() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SingleBars", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SingleLine() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SingleLine", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SinglePie() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SinglePie", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property TLD_Icon16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TLD_Icon16", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property TLD_Icon32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TLD_Icon32", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property TLD_Icon32_Icon() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("TLD_Icon32_Icon", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property UltraKPISingle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UltraKPISingle", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property UltraKPITwo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UltraKPITwo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property UpdateDBDatesDescription() As String
            Get
                Return ResourceManager.GetString("UpdateDBDatesDescription", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WordExport() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WordExport", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property WorkWeekCalendar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WorkWeekCalendar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
