
''' <summary>
''' The IOLDT main window with a test driving it. The program reads its own command line (a test
''' host's would end it), so each test starts this assembly as a program of its own (Main): it
''' gives the main window a data folder of its own, settings without login and splash, the master
''' description beside the program in its catalog folder, clears the add-in's evaluation check by
''' reflection, runs the main window and the test's steps (Shared Sub of Steps named by
''' IOLDT_STEPS) against it, and prints "STEPS DONE" or the failure.
''' </summary>
Public Class MainWindow
    Public Shared Form As Form
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Test side: runs the steps in a new process with the given environment.
    ''' </summary>
    Public Shared Sub Run(ByVal Steps As String, ParamArray Env() As String)
        Dim S As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "IOLDT_Master.Tests.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        S.EnvironmentVariables("IOLDT_STEPS") = Steps
        S.EnvironmentVariables("MONO_IOMAP") = "all"
        For i As Integer = 0 To Env.Length - 2 Step 2
            S.EnvironmentVariables(Env(i)) = Env(i + 1)
        Next
        Using P As Process = Process.Start(S)
            Dim Out = P.StandardOutput.ReadToEndAsync
            Dim Err = P.StandardError.ReadToEndAsync
            If Not P.WaitForExit(180000) Then P.Kill()
            P.WaitForExit()
            Assert.True(Out.Result.Contains("STEPS DONE"), Out.Result & Err.Result)
        End Using
    End Sub

    <STAThread>
    Public Shared Function Main() As Integer
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "IOLDT_Master_" & Guid.NewGuid.ToString("N"))
        IOLDT_C.modCommon.PathUserData = Folder
        Dim MasterDir As String = Path.Combine(Folder, "Devices", "Master")
        Directory.CreateDirectory(MasterDir)
        For Each F As String In Directory.GetFiles(Path.Combine(Bin, "Devices", "Master"))
            File.Copy(F, Path.Combine(MasterDir, Path.GetFileName(F)))
        Next
        Dim X As New XElement("IOLDT_Ini", New XElement("UserRole", "SpecialistRole"), New XElement("DisableLogin", "True"), New XElement("DisableSplashScreen", "True"))
        If Environment.GetEnvironmentVariable("IOLDT_SCAN") <> "" Then X.Add(New XElement("ScanAddress", Environment.GetEnvironmentVariable("IOLDT_SCAN")))
        X.Save(Path.Combine(Folder, IOLDT_P.clsIni.c_FileName_Ini))
        GetType(IOLDT_C.clsCustom).GetField("CheckValidity").SetValue(IOLDT_C.modCommon.Custom, "")

        Dim Exe As Assembly = GetType(IOLDT_GUI.ucTopology).Assembly
        Dim Forms As Object = Exe.GetType("IOLDT_Main.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Form = CType(Forms.GetType.GetProperty("frmMain").GetValue(Forms), Form)
        Dim Code As Integer = 1
        Dim T As New Thread(Sub()
                                Try
                                    WaitFor(Function() Form.IsHandleCreated AndAlso UI(Function() Form.Visible))
                                    Thread.Sleep(500)
                                    GetType(Steps).GetMethod(Environment.GetEnvironmentVariable("IOLDT_STEPS")).Invoke(Nothing, Nothing)
                                    Console.WriteLine("STEPS DONE")
                                    Code = 0
                                Catch ex As Exception
                                    Console.WriteLine(If(ex.InnerException, ex).ToString)
                                End Try
                                Console.Out.Flush()
                                Try
                                    Directory.Delete(Folder, True)
                                Catch ex As Exception
                                End Try
                                Environment.Exit(Code)
                            End Sub) With {.IsBackground = True}
        T.Start()
        Application.Run(Form)
        Return Code
    End Function

    Public Shared Function UI(Of T)(ByVal F As Func(Of T)) As T
        Return CType(Form.Invoke(F), T)
    End Function

    Public Shared Sub UI(ByVal A As Action)
        Form.Invoke(A)
    End Sub

    ''' <summary>
    ''' For a step that opens a modal dialog: it runs on after the step.
    ''' </summary>
    Public Shared Sub UILater(ByVal A As Action)
        Form.BeginInvoke(A)
    End Sub

    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal What As String = "", Optional ByVal Seconds As Integer = 30)
        Dim Till As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Till Then Throw New TimeoutException("waiting for " & What)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' A field (or a WithEvents member) of a form or panel, also a private one.
    ''' </summary>
    Public Shared Function Member(ByVal Obj As Object, ByVal Name As String) As Object
        Dim Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Dim T As Type = If(TypeOf Obj Is Type, CType(Obj, Type), Obj.GetType)
        Dim O As Object = If(TypeOf Obj Is Type, Nothing, Obj)
        Dim F As FieldInfo = T.GetField(Name, Flags)
        If IsNothing(F) Then F = T.GetField("_" & Name, Flags)
        If Not IsNothing(F) Then Return F.GetValue(O)
        Return T.GetProperty(Name, Flags).GetValue(O)
    End Function

    ''' <summary>
    ''' The main window's module state (Ini, Project).
    ''' </summary>
    Public Shared Function ModMain(ByVal Name As String) As Object
        Return Member(GetType(IOLDT_GUI.ucTopology).Assembly.GetType("IOLDT_Main.modMain"), Name)
    End Function

    ''' <summary>
    ''' The open form of the type named, or Nothing.
    ''' </summary>
    Public Shared Function OpenForm(ByVal TypeName As String) As Form
        Return UI(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.GetType.Name = TypeName))
    End Function

    ''' <summary>
    ''' Waits for a message box (also one shown from a communication thread), answers it with
    ''' its button of that result and returns its text.
    ''' </summary>
    Public Shared Function Answer(Optional ByVal Result As DialogResult = DialogResult.OK) As String
        Dim Box As Form = Nothing
        WaitFor(Function()
                    Box = OpenForm("MessageBoxForm")
                    Return Not IsNothing(Box)
                End Function, "a message box")
        Dim Text As String = CStr(Member(Box, "msgbox_text"))
        Dim B As Button = CType(Member(Box, "buttons"), Button()).First(Function(X) Not IsNothing(X) AndAlso X.Text.Replace("&", "") = Result.ToString)
        Box.Invoke(Sub() B.PerformClick())
        Return Text
    End Function
End Class
