' Maps the communication profiles of IO-Link devices and of the fieldbus side to display text,
' short codes and image keys, and loads the shared image lists those keys index. A profile object
' is built from an enum value, and Init fills its text and ImageName in one Select Case. The
' ImageName values match keys that InitImageListCNP adds to ImageListCNP and ImageListPIC, and
' both lists start empty.
Imports System
Imports System.Environment
Imports IOLDT_IODI

Public Module modCommNetProfile

   ''' <summary>
   ''' The aliases after SIO reuse earlier values, so for example DI_C_Q equals IOLINK and selects
   ''' the same Init branch.
   ''' </summary>
   Enum eIOLCommNetProfile
      unknown
      IOLINK
      IOLINK_safety
      IOLINK_wireless
      IOLINK_FB
      Technology
      SIO
      ' The names the device catalog and the tools use
      none = unknown
      Safety = IOLINK_safety
      Wireless = IOLINK_wireless
      FunctionBlock = IOLINK_FB
      TechnologyInterface = Technology
      DI_C_Q = IOLINK
   End Enum

   ''' <summary>
   ''' SerialComLayer and CommNetProfileUSB both equal USB, so either name gets the text "USB" and
   ''' the abbreviation "US".
   ''' </summary>
   Enum eFBCommNetProfile
      unknown
      USB
      PROFINET
      PROFIBUS
      EtherNetIP
      EtherCAT
      IndustrialEthernet
      CommNetProfileCCLINK
      ' The names the transports and the project use
      SerialComLayer = USB
      CommNetProfileUSB = USB
      CommNetProfileProfinet = PROFINET
      CommNetProfileProfibus = PROFIBUS
      CommNetProfileEtherCAT = EtherCAT
      CommNetProfileEthernet = IndustrialEthernet
   End Enum

   ''' <summary>
   ''' Holds one IO-Link-side profile with its technology code and IO-Link revision; every field
   ''' except IOLRevision is set only by Init.
   ''' </summary>
   Class clsIOLCommNetProfile
      Private vCommNetProfile As eIOLCommNetProfile = eIOLCommNetProfile.unknown
      Private vTechnology As String = ""
      Private vIOLRevision As iIODI.eIOLRevision = iIODI.eIOLRevision.unknown
      Private vText As String = ""
      ''' <summary>
      ''' Has no initializer, so TechnologyText is Nothing until a Technology profile with one of
      ''' the three known codes sets it.
      ''' </summary>
      Private vTechnologyText As String
      Private vImageName As String = ""

      Public Sub New(ByVal CNP As eIOLCommNetProfile, _
                     Optional ByVal Techno As String = "")
         Init(CNP, Techno)
      End Sub

      ''' <summary>
      ''' Reinitialising resets IOLRevision to unknown, so a revision set earlier through the
      ''' property is lost and must be set again after Init.
      ''' </summary>
      Public Sub Init(ByVal CNP As eIOLCommNetProfile, _
                      Optional ByVal Techno As String = "")
         vCommNetProfile = CNP
         vTechnology = Techno
         vIOLRevision = iIODI.eIOLRevision.unknown
         Select Case CNP
            Case eIOLCommNetProfile.IOLINK
               vText = "IO-Link"
               vImageName = "IOLINK"
            Case eIOLCommNetProfile.IOLINK_safety
               vText = "IO-Link safety"
               vImageName = "IOLINK_Safety"
            Case eIOLCommNetProfile.IOLINK_wireless
               vText = "IO-Link wireless"
               vImageName = "IOLINK_Wireless"
            Case eIOLCommNetProfile.IOLINK_FB
               vText = "IO-Link function block"
               vImageName = "IOLINK_FB"
            Case eIOLCommNetProfile.Technology
               vText = "Technology"
               ' For Technology the technology code itself is the image key, e.g. "Tech_RFID"
               ' selects the RFID icon and picture; a code that InitImageListCNP does not add has
               ' no image.
               vImageName = Techno
               ' A code other than the three listed leaves TechnologyText at its earlier value.
               Select Case Techno
                  Case "Tech_BTL"
                     vTechnologyText = "BTL Magnet"
                  Case "Tech_VISION"
                     vTechnologyText = "Vision Sensor"
                  Case "Tech_RFID"
                     vTechnologyText = "RFID Interface"
               End Select
            Case eIOLCommNetProfile.SIO
               vText = "IO"
               vImageName = "SIO"
            ' Reached by unknown itself and by any integer outside the enum; the stored profile is
            ' set to unknown with the generic INTERFACE image.
            Case Else
               vCommNetProfile = eIOLCommNetProfile.unknown
               vText = "unknown"
               vImageName = "INTERFACE"
         End Select
      End Sub

      ReadOnly Property CommNetProfile() As eIOLCommNetProfile
         Get
            Return vCommNetProfile
         End Get
      End Property

      ReadOnly Property Technology() As String
         Get
            Return vTechnology
         End Get
      End Property

      Property IOLRevision() As iIODI.eIOLRevision
         Get
            Return vIOLRevision
         End Get
         Set(ByVal value As iIODI.eIOLRevision)
            vIOLRevision = value
         End Set
      End Property

      ''' <summary>
      ''' Treats the revision's integer value as major in the upper four bits and minor in the lower
      ''' four: a value of 17 gives 17 \ 16 = 1 and 17 Mod 16 = 1, so "1.1". rev_1_0_1 is returned
      ''' as text before that split.
      ''' </summary>
      ReadOnly Property IODDRevTxt() As String
         Get
            If vIOLRevision = iIODI.eIOLRevision.rev_1_0_1 Then Return "1.0.1"
            Dim I As Integer = vIOLRevision
            Dim R As String = I \ 16 & "." & I Mod 16
            Return R
         End Get
      End Property

      ''' <summary>
      ''' Uses the same nibble split as IODDRevTxt but without the rev_1_0_1 case, so that revision
      ''' yields the two-part text of its integer value.
      ''' </summary>
      ReadOnly Property IOLRevTxt() As String
         Get
            Dim I As Integer = vIOLRevision
            Dim R As String = I \ 16 & "." & I Mod 16
            Return R
         End Get
      End Property

      ReadOnly Property Text() As String
         Get
            Return vText
         End Get
      End Property

      ReadOnly Property ImageName() As String
         Get
            Return vImageName
         End Get
      End Property

      ReadOnly Property TechnologyText() As String
         Get
            Return vTechnologyText
         End Get
      End Property
   End Class

   ''' <summary>
   ''' Holds one fieldbus-side profile; Init derives the text, a two-letter abbreviation and the
   ''' image key from the enum value.
   ''' </summary>
   Class clsFBCommNetProfile
      Private vCommNetProfile As eFBCommNetProfile = eFBCommNetProfile.unknown
      Private vText As String = ""
      Private vAbbr As String = ""
      Private vImageName As String = ""

      Public Sub New(ByVal CNP As eFBCommNetProfile)
         Init(CNP)
      End Sub

      Public Sub Init(ByVal CNP As eFBCommNetProfile)
         vCommNetProfile = CNP
         ' Every branch below assigns text, abbreviation and image key, so reinitialising keeps no
         ' values from the previous profile.
         vAbbr = ""
         Select Case CNP
            Case eFBCommNetProfile.PROFINET
               vText = "PROFINET"
               vAbbr = "PN"
               vImageName = "PROFINET"
            Case eFBCommNetProfile.PROFIBUS
               vText = "PROFIBUS"
               vAbbr = "PB"
               vImageName = "PROFIBUS"
            Case eFBCommNetProfile.USB
               vText = "USB"
               vAbbr = "US"
               vImageName = "USB"
            Case eFBCommNetProfile.EtherCAT
               vText = "EtherCAT"
               vAbbr = "EC"
               vImageName = "EtherCAT"
            Case eFBCommNetProfile.EtherNetIP
               vText = "EtherNet/IP"
               vAbbr = "EI"
               vImageName = "EtherNetIP"
            Case eFBCommNetProfile.IndustrialEthernet
               vText = "Industrial Ethernet"
               vAbbr = "IE"
               vImageName = "IndustrialEthernet"
            Case eFBCommNetProfile.CommNetProfileCCLINK
               vText = "CC-Link"
               vAbbr = "CC"
               ' CC-Link has no image of its own added by InitImageListCNP, so it uses the
               ' INTERFACE key, which only ImageListCNP holds.
               vImageName = "INTERFACE"
            Case Else
               vCommNetProfile = eFBCommNetProfile.unknown
               vText = "unknown"
               vAbbr = "NN"
               vImageName = "INTERFACE"
         End Select
      End Sub

      ReadOnly Property CommNetProfile() As eFBCommNetProfile
         Get
            Return vCommNetProfile
         End Get
      End Property

      ReadOnly Property Text() As String
         Get
            Return vText
         End Get
      End Property

      ReadOnly Property Abbr() As String
         Get
            Return vAbbr
         End Get
      End Property

      ReadOnly Property ImageName() As String
         Get
            Return vImageName
         End Get
      End Property
   End Class

#Region "  Open/CloseProject  "

   ''' <summary>
   ''' These are module-level, so every caller shares the same two lists; both stay empty until
   ''' InitImageListCNP runs.
   ''' </summary>
   Public ImageListCNP As New System.Windows.Forms.ImageList
   Public ImageListPIC As New System.Windows.Forms.ImageList

   Public Sub InitImageListCNP()
      ' Clearing first lets the sub run again without adding a second entry under each key.
      ImageListCNP.Images.Clear()
      ImageListCNP.Images.Add("INTERFACE", My.Resources._Interface)
      ImageListCNP.Images.Add("CATALOG", My.Resources.Catalog)
      ImageListCNP.Images.Add("NONE", My.Resources.None)
      ImageListCNP.Images.Add("SIO", My.Resources.SIO)
      ImageListCNP.Images.Add("EMPTY", My.Resources.empty)
      ImageListCNP.Images.Add("IOLINK", My.Resources.IOLINK)
      ImageListCNP.Images.Add("IOLINK_Safety", My.Resources.IOLINK_Safety)
      ImageListCNP.Images.Add("IOLINK_Wireless", My.Resources.IOLINK_Wireless)
      ImageListCNP.Images.Add("IOLINK_FB", My.Resources.IOLINK_FB)
      ImageListCNP.Images.Add("PROFINET", My.Resources.PROFINET)
      ImageListCNP.Images.Add("PROFIBUS", My.Resources.PROFIBUS)
      ImageListCNP.Images.Add("USB", My.Resources.USB)
      ImageListCNP.Images.Add("EtherNetIP", My.Resources.EtherNetIP)
      ImageListCNP.Images.Add("EtherCAT", My.Resources.EtherCAT)
      ImageListCNP.Images.Add("IndustrialEthernet", My.Resources.IndustrialEthernet)
      ImageListCNP.Images.Add("Tech_RFID", My.Resources.Tech_RFID)
      ImageListCNP.Images.Add("Tech_BTL", My.Resources.Tech_BTL)
      ImageListCNP.Images.Add("Tech_VISION", My.Resources.Tech_VISION)

      ' Vorgabewerte überschreiben

      Dim S As New System.Drawing.Size With {.Height = 87, .Width = 256}
      ' The size is set before the images are added, because an ImageList stores each image at its
      ' ImageSize. 256 by 87 keeps these pictures larger than ImageListCNP, which keeps the
      ' default size.
      ImageListPIC.ImageSize = S
      ImageListPIC.Images.Clear()
      ' Unlike ImageListCNP, this list has no INTERFACE, SIO, NONE or EMPTY entry, so those image
      ' names find no picture here; NOBITMAP is its only generic picture.
      ImageListPIC.Images.Add("NOBITMAP", My.Resources.NoBitmap)
      ImageListPIC.Images.Add("EtherCAT", My.Resources.EtherCAT_PIC)
      ImageListPIC.Images.Add("EtherNetIP", My.Resources.EtherNetIP_PIC)
      ImageListPIC.Images.Add("IndustrialEthernet", My.Resources.IndustrialEthernet_PIC)
      ImageListPIC.Images.Add("PROFIBUS", My.Resources.PROFIBUS_PIC)
      ImageListPIC.Images.Add("PROFINET", My.Resources.PROFINET_PIC)
      ImageListPIC.Images.Add("USB", My.Resources.USB_PIC)
      ImageListPIC.Images.Add("IOLINK", My.Resources.IOLINK_PIC)
      ImageListPIC.Images.Add("IOLINK_FB", My.Resources.IOLINK_FB_PIC)
      ImageListPIC.Images.Add("IOLINK_Safety", My.Resources.IOLINK_Safety_PIC)
      ImageListPIC.Images.Add("IOLINK_Wireless", My.Resources.IOLINK_Wireless_PIC)
      ImageListPIC.Images.Add("Tech_BTL", My.Resources.Tech_BTL_PIC)
      ImageListPIC.Images.Add("Tech_RFID", My.Resources.Tech_RFID_PIC)
      ImageListPIC.Images.Add("Tech_VISION", My.Resources.Tech_VISION_PIC)

   End Sub

#End Region


End Module
