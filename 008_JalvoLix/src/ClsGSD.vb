''' <summary>
''' Imports a device description file into a new clsGSDdata store and answers queries from that
''' store. Import sends a name ending in "xml" to GSDML.Import along with ModulID, and any other
''' file to GSDDP.Import. It then rewrites Bitmap_Device as a .bmp path relative to the file. The
''' query methods read whatever the most recent Import stored.
''' </summary>
Public Class ClsGSD
    Dim GSDDP As New clsGSDDP
    Dim GSDML As New clsGSDML
    Dim GSDdata As New clsGSDdata


    Public Function Import(ByVal GSD As String, ByVal ModulID As String) As Integer
        Dim BitmapFilename As String
        ' A fresh store on each call, so nothing from an earlier file survives into the queries.
        GSDdata = New clsGSDdata
        Dim RetVal As Integer

        'Import GSD
        If LCase(Right(GSD, 3)) = "xml" Then
            RetVal = GSDML.Import(GSD, ModulID, GSDdata)
        Else
            RetVal = GSDDP.Import(GSD, GSDdata)
        End If


        'Get Bitmapname
        BitmapFilename = GSDdata.GetAttribute("Bitmap_Device")
        BitmapFilename = BitmapFilename & ".bmp"
        Select Case EngineeringTool
            ' For STEP7 the bitmap path points into NSBMP one level above GetPath(GSD); for any
            ' other tool it points directly into GetPath(GSD).
            Case e_EngineeringTool.STEP7 : BitmapFilename = GetPath(GSD) & "\..\NSBMP\" & BitmapFilename
            Case Else : BitmapFilename = GetPath(GSD) & "\" & BitmapFilename
        End Select
        GSDdata.PutAttribute("Bitmap_Device", BitmapFilename)
        Return (RetVal)
    End Function

    Public Function GetAttribute(ByVal Name As String) As String
        Return (GSDdata.GetAttribute(Name))
    End Function

    Public Function GetSlotDefinition() As clsGSDdata.s_GSDdata.s_SlotDefinition()
        Return (GSDdata.GSDdata.SlotDefinitions)
    End Function

    Public Function GetModule(ByVal Reference As ULong) As clsGSDdata.s_GSDdata.s_Module
        Dim i As Integer
        Dim MOD0 As clsGSDdata.s_GSDdata.s_Module = Nothing
        MOD0 = New clsGSDdata.s_GSDdata.s_Module
        If IsNothing(GSDdata.GSDdata.Modules) = False Then
            For i = 0 To GSDdata.GSDdata.Modules.Length - 1
                If GSDdata.GSDdata.Modules(i).Reference = Reference Then
                    Return (GSDdata.GSDdata.Modules(i))
                End If
            Next
        End If
        ' No match, or no module list, returns a new default s_Module rather than Nothing.
        Return (MOD0)
    End Function
End Class
