''' <summary>Application-wide state of the dashboard: host arguments, folders, edition, palettes and helpers.</summary>
Public Module Globals

    ''' <summary>Host objects and command-line Key=Value pairs; a missing key reads as Nothing.</summary>
    Public Property Args As New Hashtable

    ''' <summary>The plug-in loader that DashboardAddIn fills; DashboardGrid creates panels through it.</summary>
    Public Property Plugins As New PluginController

    Public Property IsAllowedToExportToExcel As Boolean = True
    Public Property DefaultColumnWidth As Integer = 100
    Public Property ErrorName As String = ""
    Public Property ErrorEmail As String = ""

#Region "Folders"
    Public ReadOnly Property InstallPath As String
        Get
            ' GetDirectoryName gives the folder of the assembly that contains Globals, without a
            ' trailing backslash; PluginsFolder appends its own.
            Return Path.GetDirectoryName(GetType(Globals).Assembly.Location)
        End Get
    End Property

    Public ReadOnly Property PluginsFolder As String
        Get
            Return InstallPath & "\Plugins"
        End Get
    End Property

    Private _AppDataFolder As String
    ''' <summary>Folder of the log, palettes and global settings (created on first use).</summary>
    Public Property AppDataFolder As String
        Get
            ' The default is computed once and kept, and a value given through the setter replaces
            ' it. Every read creates the folder if it is absent and swallows any failure, so the
            ' path comes back whether or not the folder exists; GlobalSettingsPath, ColorsPath and
            ' Logging.LogFile all read it.
            If _AppDataFolder Is Nothing Then _AppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WelvoVia Dash"
            If Not Directory.Exists(_AppDataFolder) Then
                Try
                    Directory.CreateDirectory(_AppDataFolder)
                Catch
                End Try
            End If
            Return _AppDataFolder
        End Get
        Set(ByVal value As String)
            _AppDataFolder = value
        End Set
    End Property

    Public ReadOnly Property GlobalSettingsPath As String
        Get
            Return AppDataFolder & "\GlobalSettings.xml"
        End Get
    End Property

    Private _SavesFolder As String
    ''' <summary>Root of the saved dashboards; an empty value falls back to the default folder.</summary>
    Public Property SavesFolder As String
        Get
            ' Unlike AppDataFolder, the folder is created only when the default is chosen. A
            ' folder set by the caller is returned as given without a check, and setting an empty
            ' string or Nothing brings back the default on the next read.
            If String.IsNullOrEmpty(_SavesFolder) Then
                _SavesFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\WelvoVia Dashboards"
                Try
                    Directory.CreateDirectory(_SavesFolder)
                Catch
                End Try
            End If
            Return _SavesFolder
        End Get
        Set(ByVal value As String)
            _SavesFolder = value
        End Set
    End Property
#End Region

#Region "Edition"
    ''' <summary>
    ''' Before any activation the edition is "None", which EditionRank maps to 0, so every edition
    ''' check reads False.
    ''' </summary>
    Private _Edition As String = "None"
    Private _SerialNumber As String = "Unregistered"

    Public ReadOnly Property Edition As String
        Get
            Return _Edition
        End Get
    End Property
    Friend Sub SetEdition(ByVal Edition As String)
        _Edition = If(Edition, "None")
    End Sub
    Public ReadOnly Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
    End Property
    Friend Sub SetSerialNumber(ByVal SerialNumber As String)
        _SerialNumber = SerialNumber
    End Sub

    ' An edition includes the panels of the editions below it: Express < Personal < Manager < Admin.
    Private Function EditionRank() As Integer
        ' Names outside the four tiers, such as "Alerts", "WelvoVia Results" and "None", rank 0
        ' and pass no tier check. Example: "Manager" ranks 3, so IsExpressEdition,
        ' IsPersonalEdition and IsManagerEdition are True and IsAdminEdition is False.
        Select Case _Edition
            Case "Express" : Return 1
            Case "Personal" : Return 2
            Case "Manager" : Return 3
            Case "Admin" : Return 4
        End Select
        Return 0
    End Function
    Public ReadOnly Property IsExpressEdition As Boolean
        Get
            Return EditionRank() >= 1
        End Get
    End Property
    Public ReadOnly Property IsPersonalEdition As Boolean
        Get
            Return EditionRank() >= 2
        End Get
    End Property
    Public ReadOnly Property IsManagerEdition As Boolean
        Get
            Return EditionRank() >= 3
        End Get
    End Property
    Public ReadOnly Property IsAdminEdition As Boolean
        Get
            Return EditionRank() >= 4
        End Get
    End Property
    Public ReadOnly Property IsAlertsEdition As Boolean
        Get
            Return _Edition = "Alerts"
        End Get
    End Property
    Public ReadOnly Property IsWelvoViaEdition As Boolean
        Get
            Return _Edition = "WelvoVia Results"
        End Get
    End Property

    ''' <summary>True when the Alerts product has left its install key in the registry.</summary>
    Public ReadOnly Property IsAlertsInstalled As Boolean
        Get
            Try
                ' OpenSubKey with only a name opens the key read-only and gives Nothing when it is
                ' absent; Using disposes it at once, since only its presence matters. Any
                ' exception, for instance from missing access rights, reads as not installed.
                Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\DalviVel\WelvoViaAlerts")
                    Return Key IsNot Nothing
                End Using
            Catch
                Return False
            End Try
        End Get
    End Property

    ' Customer options come with the activation, as the edition and serial number do; with no activation none is on.
    Private _CustomOptions As String() = {}
    Public Function CheckCustomOption(ByVal OptionName As String) As Boolean
        ' Matching ignores case with an ordinal comparison, so "reports" finds "Reports"; with the
        ' empty default array every option is off.
        Return _CustomOptions.Contains(OptionName, StringComparer.OrdinalIgnoreCase)
    End Function
    Friend Sub SetCustomOptions(ByVal ParamArray Options As String())
        _CustomOptions = Options
    End Sub
#End Region

#Region "Colour palettes"
    Private _ColorPallets As List(Of List(Of Color))
    ''' <summary>The four chart palettes.</summary>
    Public Property ColorPallets As List(Of List(Of Color))
        Get
            ' Defaults are built only on the first read, so palettes set through the setter or by
            ' DeserializeColors are never overwritten by them.
            If _ColorPallets Is Nothing Then _ColorPallets = DefaultColorPallets()
            Return _ColorPallets
        End Get
        Set(ByVal value As List(Of List(Of Color)))
            _ColorPallets = value
        End Set
    End Property

    Private Function DefaultColorPallets() As List(Of List(Of Color))
        ' The first palette has ten colours and the other three have six each. DeserializeColors
        ' fills missing palettes from this list by position, so the order here decides which
        ' default fills which slot.
        Dim Sets As Color()() = {
            New Color() {Color.SteelBlue, Color.Orange, Color.ForestGreen, Color.Firebrick, Color.MediumPurple, Color.SaddleBrown, Color.HotPink, Color.Gray, Color.Olive, Color.DarkCyan},
            New Color() {Color.FromArgb(31, 119, 180), Color.FromArgb(174, 199, 232), Color.FromArgb(255, 127, 14), Color.FromArgb(255, 187, 120), Color.FromArgb(44, 160, 44), Color.FromArgb(152, 223, 138)},
            New Color() {Color.Navy, Color.RoyalBlue, Color.CornflowerBlue, Color.LightSteelBlue, Color.SlateGray, Color.DarkSlateBlue},
            New Color() {Color.DarkRed, Color.Crimson, Color.Tomato, Color.Coral, Color.Goldenrod, Color.Khaki}}
        Dim Result As New List(Of List(Of Color))
        For Each s As Color() In Sets
            Result.Add(New List(Of Color)(s))
        Next
        Return Result
    End Function

    Private ReadOnly Property ColorsPath As String
        Get
            Return AppDataFolder & "\Colors.xml"
        End Get
    End Property

    Public Sub SerializeColors()
        Dim Settings As New XmlWriterSettings With {.Indent = True}
        Using xw As XmlWriter = XmlWriter.Create(ColorsPath, Settings)
            xw.WriteStartElement("ColorPallets")
            For Each Pallet As List(Of Color) In ColorPallets
                xw.WriteStartElement("Pallet")
                For Each c As Color In Pallet
                    xw.WriteStartElement("Color")
                    ' ToArgb packs alpha, red, green and blue into one signed Int32, so opaque
                    ' colours are written as negative numbers: Color.FromArgb(31, 119, 180) has
                    ' alpha 255, is 0xFF1F77B4 and is written as -14714956.
                    xw.WriteAttributeString("ARGB", c.ToArgb.ToString)
                    xw.WriteEndElement()
                Next
                xw.WriteEndElement()
            Next
            xw.WriteEndElement()
        End Using
    End Sub

    ''' <summary>Reads the saved palettes; without a file the defaults stay.</summary>
    Public Sub DeserializeColors()
        If Not File.Exists(ColorsPath) Then Return
        Dim Result As New List(Of List(Of Color))
        Using reader As XmlReader = XmlReader.Create(ColorsPath)
            ' Each Pallet element starts a new list and every Color goes into the latest one; a
            ' Color before the first Pallet is dropped, and the root element matches neither name.
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.LocalName = "Pallet" Then
                        Result.Add(New List(Of Color))
                    ElseIf reader.LocalName = "Color" AndAlso Result.Count > 0 Then
                        ' CInt reads back the signed number SerializeColors wrote, and FromArgb
                        ' with one Int32 restores the alpha as well.
                        Result(Result.Count - 1).Add(Color.FromArgb(CInt(reader("ARGB"))))
                    End If
                End If
            End While
        End Using
        ' Fewer than four saved palettes are padded with defaults by position: with two in the
        ' file, slots 2 and 3 take default palettes 2 and 3. More than four are all kept.
        While Result.Count < 4
            Result.Add(DefaultColorPallets()(Result.Count))
        End While
        ColorPallets = Result
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Writes an object (a Font, a Color ...) as "type|invariant text" for an XML attribute.</summary>
    Public Function SerializeObject(ByVal Obj As Object) As String
        If Obj Is Nothing Then Return ""
        ' TypeDescriptor finds the type's converter, for example ColorConverter for a Color; the
        ' invariant form keeps the text the same under every user culture.
        Dim Converter As TypeConverter = TypeDescriptor.GetConverter(Obj)
        ' The assembly-qualified name lets Type.GetType find the type again later;
        ' DeserializeObject splits at the first "|", so the value text may itself contain "|".
        Return Obj.GetType.AssemblyQualifiedName & "|" & Converter.ConvertToInvariantString(Obj)
    End Function

    Public Function DeserializeObject(ByVal Text As String) As Object
        If String.IsNullOrEmpty(Text) OrElse Not Text.Contains("|") Then Return Nothing
        Dim i As Integer = Text.IndexOf("|"c)
        Dim T As Type = Type.GetType(Text.Substring(0, i), True)
        Return TypeDescriptor.GetConverter(T).ConvertFromInvariantString(Text.Substring(i + 1))
    End Function

    ''' <summary>Plain text of an RTF value; other values are returned as their text.</summary>
    Public Function ConvertRTFToText(ByVal RTF As Object) As String
        If RTF Is Nothing OrElse IsDBNull(RTF) Then Return ""
        Dim s As String = RTF.ToString
        ' Text that does not start with the RTF header, after leading blanks, is returned as it
        ' is, untrimmed.
        If Not s.TrimStart.StartsWith("{\rtf") Then Return s
        Dim sb As New System.Text.StringBuilder
        ' Skip saves the Skipping state at each opening brace, and the matching closing brace
        ' restores it. A skipped destination such as the font table therefore ends with its own
        ' group, and the text after it is kept.
        Dim Skip As New Stack(Of Boolean)
        Dim Skipping As Boolean = False
        Dim i As Integer = 0
        While i < s.Length
            Dim c As Char = s(i)
            If c = "{"c Then
                Skip.Push(Skipping)
                i += 1
                ' A group opening with \* is an optional destination, and its content is skipped.
                If i + 1 < s.Length AndAlso s(i) = "\"c AndAlso s(i + 1) = "*"c Then Skipping = True
            ElseIf c = "}"c Then
                Skipping = If(Skip.Count > 0, Skip.Pop, False)
                i += 1
            ElseIf c = "\"c Then
                i += 1
                If i >= s.Length Then Exit While
                Dim n As Char = s(i)
                If n = "\"c OrElse n = "{"c OrElse n = "}"c Then
                    If Not Skipping Then sb.Append(n)
                    i += 1
                ElseIf n = "'"c AndAlso i + 2 < s.Length Then
                    ' \'hh adds one character whose code is the two hex digits, so \'e9 adds
                    ' character 233; the apostrophe and both digits are consumed.
                    If Not Skipping Then sb.Append(ChrW(Convert.ToInt32(s.Substring(i + 1, 2), 16)))
                    i += 3
                ElseIf Char.IsLetter(n) Then
                    ' A control word is its letters, an optional numeric parameter that may be
                    ' negative, and one space that only delimits it. In "\fs24 Hello" the word is
                    ' "fs", the 24 and the space are passed over, and "Hello" is kept.
                    Dim w As New System.Text.StringBuilder
                    While i < s.Length AndAlso Char.IsLetter(s(i))
                        w.Append(s(i))
                        i += 1
                    End While
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "-"c)
                        i += 1
                    End While
                    If i < s.Length AndAlso s(i) = " "c Then i += 1
                    Select Case w.ToString
                        Case "par", "line"
                            If Not Skipping Then sb.Append(vbCrLf)
                        Case "tab"
                            If Not Skipping Then sb.Append(vbTab)
                        ' These destinations turn skipping on until their group's closing brace
                        ' restores the saved state; control words not listed are dropped without
                        ' output.
                        Case "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer"
                            Skipping = True
                    End Select
                Else
                    i += 1
                End If
            ElseIf c = vbCr OrElse c = vbLf Then
                i += 1
            Else
                If Not Skipping Then sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString.Trim
    End Function
#End Region

End Module

''' <summary>Writes the dashboard's log file in Globals.AppDataFolder.</summary>
Public Class Logging
    ''' <summary>
    ''' Only the member's name reaches the log line; WriteToLog filters nothing by level.
    ''' </summary>
    Public Enum DiagnosticLevel
        InfoLog
        Informative
        Normal
        Standard
        Minimal
        Shortform
        WarningLog
        Warning
        ErrorLog
        [Error]
        Errors
        Critical
        CriticalError
        AlwaysReport
    End Enum

    Private Shared ReadOnly LogLock As New Object

    Public Shared ReadOnly Property LogFile As String
        Get
            Return Globals.AppDataFolder & "\WelvoViaDash.log"
        End Get
    End Property

    ''' <summary>Appends one line (and the exception, if any); ShowMessage also shows the message to the user.</summary>
    Public Shared Sub WriteToLog(ByVal Message As String, ByVal Level As DiagnosticLevel, Optional ByVal ex As Exception = Nothing, Optional ByVal ShowMessage As Boolean = False)
        Try
            ' Each entry starts with a local time stamp to the second and the level name in
            ' brackets; the exception text, with its stack trace, follows on the next lines.
            Dim Line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & Level.ToString & "] " & Message
            If ex IsNot Nothing Then Line &= vbCrLf & ex.ToString
            SyncLock LogLock
                File.AppendAllText(LogFile, Line & vbCrLf)
            End SyncLock
        Catch
            ' Logging must never break the caller.
        End Try
        If ShowMessage AndAlso Message <> "" Then MsgBox(Message)
    End Sub
End Class

''' <summary>Logs an error and shows it on the dashboard's status bar (and in a message box when asked).</summary>
Public Class ErrorController
    ''' <summary>
    ''' Shared across instances, so the dashboard given to the latest constructor is the one
    ''' HandleError reports to; while it is Nothing, only the log and the message box are used.
    ''' </summary>
    Public Shared Property Dashboard As WelvoVia.Dashboard

    Public Sub New(ByVal Dashboard As WelvoVia.Dashboard)
        ErrorController.Dashboard = Dashboard
    End Sub

    Public Shared Sub HandleError(ByVal ex As Exception, Optional ByVal Message As String = "", Optional ByVal ShowMessageBox As Boolean = True, Optional ByVal ShowInStatusBar As Boolean = True)
        If Message = "" AndAlso ex IsNot Nothing Then Message = ex.Message
        Logging.WriteToLog(Message, Logging.DiagnosticLevel.ErrorLog, ex)
        If ShowInStatusBar AndAlso Dashboard IsNot Nothing Then
            ' The exception itself is kept as the status tag, and it may be Nothing when only a
            ' message was passed.
            Dashboard.StatusTag = ex
            Dashboard.StatusText = Message
        End If
        If ShowMessageBox Then MsgBox(Message, MsgBoxStyle.Exclamation)
    End Sub
End Class
