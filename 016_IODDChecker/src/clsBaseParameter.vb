''' <summary>
''' One command line option: its key, how its argument looks, its usage and help text, and what
''' CheckSyntax found for it. theValue(1) holds the file name of F_FILE and F_LOGFILE options.
''' </summary>
Public Class clsBaseParameter

    ''' <summary>
    ''' C_OK must be 0: CheckCommandLine returns the default value when every check passes.
    ''' </summary>
    Public Enum eCheck
        C_OK = 0
        C_NOMATCH
        C_PARAERROR
        C_PARAMISSING
        C_MULTIPLE
        C_ACCESSDENIED
    End Enum

    Public Enum eFormat
        F_NOTHING       ' the argument equals the key, e.g. "-w"
        F_FILE          ' a bare argument not starting with "-", naming an existing file
        F_LOGFILE       ' the key followed by a file name, e.g. "-lcheck.log"
    End Enum

    Public theKey As String
    Public theFormat As eFormat
    Public theUsage As String
    Public theHelp As String
    Public mMandatory As Boolean
    Public mMultiple As Boolean
    Public mDepend As String
    Public mEnabled As Boolean = False
    Public theValue As New Collection

    Public Sub New(ByVal Key As String, ByVal Format As eFormat, ByVal Usage As String, ByVal Help As String,
                   ByVal Mandatory As Boolean, ByVal Multiple As Boolean, ByVal Depend As String)
        theKey = Key
        theFormat = Format
        theUsage = Usage
        theHelp = Help
        mMandatory = Mandatory
        mMultiple = Multiple
        mDepend = Depend
    End Sub

    Public ReadOnly Property Enabled As Boolean
        Get
            Return mEnabled
        End Get
    End Property

    ''' <summary>
    ''' C_NOMATCH when the argument is not this option; otherwise the option is enabled and its
    ''' value stored, or the reason it was rejected is returned.
    ''' </summary>
    Public Function CheckSyntax(ByVal Arg As String) As eCheck
        Dim Value As String
        Select Case theFormat
            Case eFormat.F_NOTHING
                If Arg <> theKey Then Return eCheck.C_NOMATCH
                Value = ""
            Case eFormat.F_FILE
                If Arg = "" Or Mid(Arg, 1, 1) = "-" Then Return eCheck.C_NOMATCH
                Value = Arg
                Try
                    If Dir(Value) = "" Then Return eCheck.C_PARAERROR
                Catch
                    Return eCheck.C_PARAERROR
                End Try
            Case Else
                If Mid(Arg, 1, theKey.Length) <> theKey Then Return eCheck.C_NOMATCH
                Value = Mid(Arg, theKey.Length + 1)
                If Value = "" Then Return eCheck.C_PARAERROR
                Try
                    My.Computer.FileSystem.OpenTextFileWriter(Value, True).Close()
                Catch
                    Return eCheck.C_ACCESSDENIED
                End Try
        End Select
        If mEnabled And Not mMultiple Then Return eCheck.C_MULTIPLE
        mEnabled = True
        theValue.Add(Value)
        Return eCheck.C_OK
    End Function
End Class
