''' <summary>
''' The program's settings: login (roles, passwords, validity), window geometry, languages, recent
''' projects and the TCI state. Kept in PathUserData\IO-Link Device Tool - ini.xml; read when
''' created, written by Write_Ini. Without a file the observer's password is empty and the
''' maintenance and specialist passwords are the given ones, until user management changes them.
''' </summary>
Public Class clsIni
    Public Const c_FileName_Ini As String = "IO-Link Device Tool - ini.xml"
    Private Const c_MaxRecent As Integer = 3

    Public UserRole As IOLDT_D.Device_Interface.eUserRole = IOLDT_D.Device_Interface.eUserRole.ObservationRole
    Public PWO As String = ""
    Public PWM As String = "maintain"
    Public PWS As String = "special"
    Public PWTime As Integer = 0
    Public DisableLogin As Boolean = False
    Public DisableSplashScreen As Boolean = False
    Public ExitTime As Date = Date.MinValue
    Public Language As IOLDT_C.clsText.e_Language = IOLDT_C.clsText.e_Language.en
    Public IODDLanguage As IOLDT_C.clsText.e_Language = IOLDT_C.clsText.e_Language.en
    Public LastPathSaveAs As String = ""
    Public ProjectsLastOpen() As String = {}
    Public VSplitter As Integer = 0
    Public HSplitter As Integer = 0
    Public WorkbenchWidth As Integer = 1024
    Public WorkbenchHeight As Integer = 768
    Public WorkbenchLeft As Integer = 0
    Public WorkbenchTop As Integer = 0
    Public WindowState As FormWindowState = FormWindowState.Normal
    Public TCI_Installation As Boolean = False
    Public TCI_Debug As Boolean = False
    Public TCI_LastCall As String = ""
    ''' <summary>
    ''' Where the master scan sends its UDP discovery: the broadcast address (every subnet), or one
    ''' master's address.
    ''' </summary>
    Public ScanAddress As String = "255.255.255.255"

    ''' <summary>
    ''' The file the settings are kept in.
    ''' </summary>
    Public ReadOnly sIni As String

    Public Sub New()
        Me.New(PathUserData & "\" & c_FileName_Ini)
    End Sub

    Public Sub New(ByVal FileName As String)
        sIni = FileName
        If Not My.Computer.FileSystem.FileExists(sIni) Then Exit Sub
        Try
            Dim X As XElement = XElement.Load(sIni)
            Dim V = Function(Name As String, DefaultValue As String) If(X.Element(Name)?.Value, DefaultValue)
            UserRole = [Enum].Parse(GetType(IOLDT_D.Device_Interface.eUserRole), V("UserRole", UserRole.ToString))
            PWO = V("PWO", PWO)
            PWM = V("PWM", PWM)
            PWS = V("PWS", PWS)
            PWTime = CInt(V("PWTime", PWTime))
            DisableLogin = CBool(V("DisableLogin", DisableLogin))
            DisableSplashScreen = CBool(V("DisableSplashScreen", DisableSplashScreen))
            ExitTime = Date.Parse(V("ExitTime", ExitTime.ToString("o")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
            Language = [Enum].Parse(GetType(IOLDT_C.clsText.e_Language), V("Language", Language.ToString))
            IODDLanguage = [Enum].Parse(GetType(IOLDT_C.clsText.e_Language), V("IODDLanguage", IODDLanguage.ToString))
            LastPathSaveAs = V("LastPathSaveAs", LastPathSaveAs)
            ProjectsLastOpen = X.Elements("ProjectLastOpen").Select(Function(E) E.Value).ToArray
            VSplitter = CInt(V("VSplitter", VSplitter))
            HSplitter = CInt(V("HSplitter", HSplitter))
            WorkbenchWidth = CInt(V("WorkbenchWidth", WorkbenchWidth))
            WorkbenchHeight = CInt(V("WorkbenchHeight", WorkbenchHeight))
            WorkbenchLeft = CInt(V("WorkbenchLeft", WorkbenchLeft))
            WorkbenchTop = CInt(V("WorkbenchTop", WorkbenchTop))
            WindowState = [Enum].Parse(GetType(FormWindowState), V("WindowState", WindowState.ToString))
            TCI_Installation = CBool(V("TCI_Installation", TCI_Installation))
            TCI_Debug = CBool(V("TCI_Debug", TCI_Debug))
            TCI_LastCall = V("TCI_LastCall", TCI_LastCall)
            ScanAddress = V("ScanAddress", ScanAddress)
        Catch ex As Exception
            WriteLog("Ini file not readable: " & ex.Message, eWriteLog.normal)
        End Try
    End Sub

    Public Sub Write_Ini()
        Dim X As New XElement("IOLDT_Ini",
            New XElement("UserRole", UserRole), New XElement("PWO", PWO), New XElement("PWM", PWM), New XElement("PWS", PWS),
            New XElement("PWTime", PWTime), New XElement("DisableLogin", DisableLogin),
            New XElement("DisableSplashScreen", DisableSplashScreen), New XElement("ExitTime", ExitTime.ToString("o")),
            New XElement("Language", Language), New XElement("IODDLanguage", IODDLanguage),
            New XElement("LastPathSaveAs", LastPathSaveAs), ProjectsLastOpen.Select(Function(P) New XElement("ProjectLastOpen", P)),
            New XElement("VSplitter", VSplitter), New XElement("HSplitter", HSplitter),
            New XElement("WorkbenchWidth", WorkbenchWidth), New XElement("WorkbenchHeight", WorkbenchHeight),
            New XElement("WorkbenchLeft", WorkbenchLeft), New XElement("WorkbenchTop", WorkbenchTop),
            New XElement("WindowState", WindowState), New XElement("TCI_Installation", TCI_Installation),
            New XElement("TCI_Debug", TCI_Debug), New XElement("TCI_LastCall", TCI_LastCall),
            New XElement("ScanAddress", ScanAddress))
        X.Save(sIni)
    End Sub

    ''' <summary>
    ''' Puts a project file first in the recent list (at most three); an empty name (save or open
    ''' cancelled) changes nothing.
    ''' </summary>
    Public Sub NewProject(ByVal FileName As String)
        If FileName = "" Then Exit Sub
        ProjectsLastOpen = {FileName}.Concat(ProjectsLastOpen.Where(Function(P) Not String.Equals(P, FileName, StringComparison.OrdinalIgnoreCase))).Take(c_MaxRecent).ToArray
    End Sub
End Class
