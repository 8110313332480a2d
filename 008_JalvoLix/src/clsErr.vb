''' <summary>
''' Defines the status codes returned by the file and checksum routines, together with a mapping
''' from each code to a short English message for display.
''' </summary>
Public Class clsErr

    ''' <summary>
    ''' Only ok is given an explicit value; the remaining members count up from it, so fileNotFound
    ''' is 1 and cantCreateTempFolder is 10.
    ''' </summary>
    Public Enum Code As Integer
        ok = 0
        fileNotFound
        accessDenied
        pathNotFound
        noStamp
        crcError
        langExist
        emptyfile
        noLanguage
        fileTypeError
        cantCreateTempFolder
    End Enum

    ''' <summary>
    ''' This structure pairs a status code with its message text.
    ''' </summary>
    Structure s_result
        Dim Code As Code
        Dim Text As String
    End Structure

    Public Function Text(ByVal ErrCode As clsErr.Code) As String

        Select Case ErrCode
            Case clsErr.Code.ok : Return "ok"
            Case clsErr.Code.fileNotFound : Return "file not found"
            Case clsErr.Code.accessDenied : Return "access denied"
            Case clsErr.Code.pathNotFound : Return "path not found"
            Case clsErr.Code.noStamp : Return "no stamp"
            Case clsErr.Code.crcError : Return "CRC error"
            Case clsErr.Code.langExist : Return "language exists"
            Case clsErr.Code.emptyfile : Return "empty file"
            Case clsErr.Code.noLanguage : Return "no language"
            Case clsErr.Code.fileTypeError : Return "file type error"
            Case clsErr.Code.cantCreateTempFolder : Return "can't create temporary folder"
            ' Any integer cast to Code that matches no member ends up here, for example 99.
            Case Else : Return "system error"
        End Select

    End Function

End Class
