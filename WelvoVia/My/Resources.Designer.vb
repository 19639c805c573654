' Strongly typed access to the dashboard's resources: the strings of Resources.resx and the images embedded from My\Images.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("WelvoVia.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Private Function GetImage(ByVal Name As String) As Global.System.Drawing.Bitmap
            Using s As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("WelvoVia.Images." & Name & ".png")
                If s Is Nothing Then Return Nothing
                Using b As New Global.System.Drawing.Bitmap(s)
                    Return New Global.System.Drawing.Bitmap(b)
                End Using
            End Using
        End Function

        Friend ReadOnly Property HelperPopupExportToExcel() As String
            Get
                Return ResourceManager.GetString("HelperPopupExportToExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelperPopupListGroup() As String
            Get
                Return ResourceManager.GetString("HelperPopupListGroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HTMLSample() As String
            Get
                Return ResourceManager.GetString("HTMLSample", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Collapse_All() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("Collapse_All")
            End Get
        End Property

        Friend ReadOnly Property ErrorReport() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("ErrorReport")
            End Get
        End Property

        Friend ReadOnly Property ExcelExport() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("ExcelExport")
            End Get
        End Property

        Friend ReadOnly Property Expand_All() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("Expand_All")
            End Get
        End Property

        Friend ReadOnly Property FontIcon() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("FontIcon")
            End Get
        End Property

        Friend ReadOnly Property HelpIcon() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("HelpIcon")
            End Get
        End Property

        Friend ReadOnly Property HelperPopupExportToExcelImage() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("HelperPopupExportToExcelImage")
            End Get
        End Property

        Friend ReadOnly Property HelperPopupListGroupImage() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("HelperPopupListGroupImage")
            End Get
        End Property

        Friend ReadOnly Property InsertRow() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("InsertRow")
            End Get
        End Property

        Friend ReadOnly Property MoveDown() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("MoveDown")
            End Get
        End Property

        Friend ReadOnly Property MoveUp() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("MoveUp")
            End Get
        End Property

        Friend ReadOnly Property SelectColorIcon() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("SelectColorIcon")
            End Get
        End Property

        Friend ReadOnly Property SingleBars() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("SingleBars")
            End Get
        End Property

        Friend ReadOnly Property SingleFunnel() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("SingleFunnel")
            End Get
        End Property

        Friend ReadOnly Property SingleLine() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("SingleLine")
            End Get
        End Property

        Friend ReadOnly Property SinglePie() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("SinglePie")
            End Get
        End Property

        Friend ReadOnly Property TLA_LogoIcon() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("TLA_LogoIcon")
            End Get
        End Property

        Friend ReadOnly Property TLDash_logo() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("TLDash_logo")
            End Get
        End Property

        Friend ReadOnly Property Upload() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("Upload")
            End Get
        End Property

        Friend ReadOnly Property appbar_add() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("appbar_add")
            End Get
        End Property

        Friend ReadOnly Property appbar_check() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("appbar_check")
            End Get
        End Property

        Friend ReadOnly Property appbar_delete() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("appbar_delete")
            End Get
        End Property

        Friend ReadOnly Property appbar_draw_brush() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("appbar_draw_brush")
            End Get
        End Property

        Friend ReadOnly Property appbar_page_delete() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("appbar_page_delete")
            End Get
        End Property

        Friend ReadOnly Property modern_barchart() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("modern_barchart")
            End Get
        End Property

        Friend ReadOnly Property modern_funnel() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("modern_funnel")
            End Get
        End Property

        Friend ReadOnly Property modern_linechart() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("modern_linechart")
            End Get
        End Property

        Friend ReadOnly Property modern_piechart() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("modern_piechart")
            End Get
        End Property

        Friend ReadOnly Property tlbrAbout() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrAbout")
            End Get
        End Property

        Friend ReadOnly Property tlbrHelp() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrHelp")
            End Get
        End Property

        Friend ReadOnly Property tlbrLoad() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrLoad")
            End Get
        End Property

        Friend ReadOnly Property tlbrNew() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrNew")
            End Get
        End Property

        Friend ReadOnly Property tlbrPrint() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrPrint")
            End Get
        End Property

        Friend ReadOnly Property tlbrRefresh() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrRefresh")
            End Get
        End Property

        Friend ReadOnly Property tlbrSave() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrSave")
            End Get
        End Property

        Friend ReadOnly Property tlbrSettings() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("tlbrSettings")
            End Get
        End Property

        Friend ReadOnly Property PanelSettings() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("PanelSettings")
            End Get
        End Property

        Friend ReadOnly Property PanelRefresh() As Global.System.Drawing.Bitmap
            Get
                Return GetImage("PanelRefresh")
            End Get
        End Property

    End Module
End Namespace
