''' <summary>
''' Maps the OEM selected in the INI settings to vendor branding values. It also maps product-name
''' substrings of an attached IO-Link master to a serial baud rate, a multi-port flag and a board
''' picture. Every branding property first calls GetProperties, which re-runs the OEM Select in
''' GetProperties1 and writes all six backing fields, so each property read reflects the current INI
''' value. An OEM without a Case ends the whole application after a critical message box. The
''' product-name functions do not depend on the OEM and test their marker strings in a fixed order,
''' where the first match decides the result.
''' </summary>
Public Class clsCustom

    ''' <summary>
    ''' NotDefined and NotValid have no Case in GetProperties1, like several other members, so
    ''' reading any branding property with one of them configured terminates the program.
    ''' </summary>
    Public Enum e_OEM
        NotDefined = -1
        NotValid = 0
        ELNERO = 1
        Elnovex = 2
        Ixmerix = 3
        Valvinix = 4
        Minomex = 5
        STMicroelectronics = 6
        Microchip = 7
        Infineon = 8
        Fujitsu = 9
        DalbeRio = 10
        Pelrebex = 11
        Pelvitia = 12
    End Enum

    ''' <summary>
    ''' These backing fields are written together by GetProperties1. Every property read either
    ''' refills them or ends the process, so these start values are never returned.
    ''' </summary>
    Private vVendorID As Integer = 0
    Private vVendorAbbr As String = ""
    Private vVendorName As String = ""
    Private vGUID As String = ""
    Private vSplashScreen As Image = Nothing
    Private vInstalledLanguages As Integer = 0

    Private Sub GetProperties()
        ' A False result means the configured OEM has no Case. End then stops the process at once,
        ' without form closing events or Finally blocks.
        If GetProperties1(INI.DTini.OEM) = False Then
            MsgBox("illegal option 0x8024", MsgBoxStyle.Critical)
            End
        End If
    End Sub


    Private Function GetProperties1(OEM As clsCustom.e_OEM) As Boolean

        ' Each Case assigns all six fields, so no value from a previously selected OEM survives a
        ' switch. Several Cases share vendor ID 335, the vendor name and the splash image, and
        ' differ only in abbreviation and GUID.
        Select Case OEM
            Case clsCustom.e_OEM.ELNERO
                vVendorID = 335
                vVendorAbbr = "ELNERO"
                vVendorName = "ELNERO TE GmbH"
                vGUID = "{c8a2d298-ad22-4d49-ae8c-277b1effbe17}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.STMicroelectronics
                vVendorID = 335
                vVendorAbbr = "STMicroelectronics"
                vVendorName = "ELNERO TE GmbH"
                vGUID = "{8DA8378E-7C75-43d0-BD78-7F1FAA8F4F8C}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Infineon
                vVendorID = 335
                vVendorAbbr = "Infineon"
                vVendorName = "ELNERO TE GmbH"
                vGUID = "{D12629CB-41ED-4d70-B853-9E451570D642}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Microchip
                vVendorID = 335
                vVendorAbbr = "Microchip"
                vVendorName = "ELNERO TE GmbH"
                vGUID = "{0E348E27-436E-4d1d-A1FB-1FC64926CDA2}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Elnovex
                vVendorID = 888
                vVendorAbbr = "Elnovex"
                vVendorName = "Elnovex GmbH"
                vGUID = "{d08502f4-7b54-4ce5-9bb5-52975566ab2f}"
                vSplashScreen = My.Resources.Elnovex_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Valvinix
                vVendorID = 303
                vVendorAbbr = "Valvinix"
                vVendorName = "Valvinix GmbH"
                vGUID = "{c951aba4-2236-4627-8054-608f1187edb8}"
                vSplashScreen = My.Resources.Valdalio_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Ixmerix
                vVendorID = 338
                vVendorAbbr = "Ixmerix"
                vVendorName = "Ixmerix electronic GmbH + Co. KG"
                vGUID = "{9a00a5dd-7965-4ec1-b15e-1317ec4ed662}"
                vSplashScreen = My.Resources.Ixmerix_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Minomex
                vVendorID = 87
                vVendorAbbr = "Minomex"
                vVendorName = "minomex sensoric gmbh"
                vGUID = "{f7ac2361-ccfd-436c-adb7-18da1f06e764}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            Case clsCustom.e_OEM.Fujitsu
                vVendorID = 335
                vVendorAbbr = "Fujitsu"
                vVendorName = "ELNERO TE GmbH"
                vGUID = "{BB18BB46-3C7F-4d57-9AD3-064E6985766C}"
                vSplashScreen = My.Resources.ELNERO_Startbildschirm
                vInstalledLanguages = 2
            ' Unlisted values return False without touching the fields, and the caller then
            ' aborts.
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Each read repeats the INI lookup and the Select instead of caching, so reading several
    ''' properties repeats the work each time.
    ''' </summary>
    Public ReadOnly Property VendorID As Integer
        Get
            GetProperties()
            Return vVendorID
        End Get
    End Property

    Public ReadOnly Property VendorAbbr As String
        Get
            GetProperties()
            Return vVendorAbbr
        End Get
    End Property

    Public ReadOnly Property VendorName As String
        Get
            GetProperties()
            Return vVendorName
        End Get
    End Property

    Public ReadOnly Property [GUID] As String
        Get
            GetProperties()
            Return vGUID
        End Get
    End Property

    ''' <summary>
    ''' SplashScreen and InstalledLanguages are declared without As, so callers receive an Object
    ''' that holds the Image or the Integer.
    ''' </summary>
    Public ReadOnly Property SplashScreen
        Get
            GetProperties()
            Return vSplashScreen
        End Get
    End Property

    Public ReadOnly Property InstalledLanguages
        Get
            GetProperties()
            Return vInstalledLanguages
        End Get
    End Property

    ''' <summary>
    ''' Returns True for any pair of arguments.
    ''' </summary>
    Public Function IsValidDevice(DeviceID As String, VendorID As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Marker groups are tested top to bottom with case-sensitive Contains, and the first group
    ''' matched supplies the rate. For example, a name containing "FUJUSB" yields 19200, while a
    ''' name matching no group, an empty string included, falls through to 921600. A Nothing name
    ''' throws on the first Contains.
    ''' </summary>
    Public Function VCPBaudrate(Productname As String) As Long

        'ELNERO PIC32 USB IO-Link Master
        If Productname.Contains("ELNERO PIC32 USB") Or Productname.Contains("PICUSB") Then
            Return 115200
        End If

        'ELNERO STM32 USB IO-Link Master
        If Productname.Contains("ELNERO STM32 USB") Or Productname.Contains("STMUSB") Then
            Return 115200
        End If


        'ELNERO USB IO-Link Master
        If Productname.Contains("ELNERO infineon USB") Or Productname.Contains("INFUSB") Or Productname.Contains("Infineon USB COM") Then
            Return 115200
        End If

        'ELNERO 16FX IO-Link Master
        If Productname.Contains("ELNERO Fujitsu USB") Or Productname.Contains("FUJUSB") Or Productname.Contains("(SK-16FX-100PMC)") Then
            Return 19200
        End If

        'ELNERO Renesas TCP IO-Link Master
        Return 921600
    End Function

    ''' <summary>
    ''' Uses the same marker groups as VCPBaudrate plus a TCP group, and only a name matching one of
    ''' them gets True. The third marker that VCPBaudrate accepts for its 115200 group is not tested
    ''' here, so a name carrying only that marker returns False.
    ''' </summary>
    Public Function ShowMultiPort(Productname As String) As Boolean

        'ELNERO PIC32 USB IO-Link Master
        If Productname.Contains("ELNERO PIC32 USB") Or Productname.Contains("PICUSB") Then
            Return True
        End If

        'ELNERO STM32 USB IO-Link Master
        If Productname.Contains("ELNERO STM32 USB") Or Productname.Contains("STMUSB") Then
            Return True
        End If

        'ELNERO USB IO-Link Master
        If Productname.Contains("ELNERO infineon USB") Or Productname.Contains("INFUSB") Then
            Return True
        End If

        'ELNERO 16FX IO-Link Master
        If Productname.Contains("ELNERO Fujitsu USB") Or Productname.Contains("FUJUSB") Or Productname.Contains("(SK-16FX-100PMC)") Then
            Return True
        End If


        'ELNERO Renesas TCP IO-Link Master
        If Productname.Contains("ELNERO Renesas TCP") Or Productname.Contains("RENTCP") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Order matters here: the "0152" test runs before the 16FX markers, so a name containing both
    ''' gets the "0152" picture. Any name that matches nothing gets the generic master picture.
    ''' </summary>
    Public Function GetDevicePicture(Productname As String) As Image

        'ELNERO PIC32 USB IO-Link Master
        If Productname.Contains("ELNERO PIC32 USB") Or Productname.Contains("PICUSB") Then
            Return My.Resources.ZMDPIC32Board
        End If

        'ELNERO STM32 USB IO-Link Master
        If Productname.Contains("ELNERO STM32 USB") Or Productname.Contains("STMUSB") Then
            Return My.Resources.STM32Board
        End If

        'ELNERO USB IO-Link Master

        If Productname.Contains("ELNERO infineon USB") Or Productname.Contains("INFUSB") Then
            Return My.Resources.INFXE166
        End If

        ' Unlike the other tests, this one looks for a bare digit sequence anywhere in the name,
        ' with no prefix or product marker around it.
        If Productname.Contains("0152") Then
            Return My.Resources.USB_IO_Link_Master_Ixmerix
        End If

        If Productname.Contains("ELNERO Fujitsu USB") Or Productname.Contains("FUJUSB") Or Productname.Contains("(SK-16FX-100PMC)") Then
            Return My.Resources.FUJ16FX
        End If

        Return My.Resources.USB_IO_Link_Master
    End Function

End Class
