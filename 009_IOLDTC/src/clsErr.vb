''' <summary>
''' Result codes of the IOLDT parts. Every "no error" spelling the callers use is the one value 0,
''' so a caller that tests one of them accepts a result given under another.
''' </summary>
Public Class clsErr

    Public Enum Code As Integer
        ok = 0
        NoError = 0
        ERR_CODE_NO_ERROR = 0
        ERR_INTERNAL_NO_ERROR = 0
        ' clsCRC
        fileNotFound
        accessDenied
        noStamp
        crcError
        emptyfile
        ' device catalog
        NoFile
        WrongCRC
        NotValide
        WrongValue
        NoTyp
        ERR_INTERNAL_IMPORT_FAILED
        ERR_CODE_UNKNOWN_IO_LINK_VERSION
        ERR_CODE_NEW_DEVICE_IMPORTED
        WARN_CODE_NEW_IODD_VERSION
        WARN_CODE_OLD_IODD_VERSION
        WARN_CODE_IODD_NOT_CHANGED
        WARN_CODE_DEVICE_NAME_CHANGE
        ' master catalog
        NewDeviceType
        SystemError
        SameVersionDeviceType
        NewFileName
        deviceNotSupported
        ReplacementDeviceTypes
        ReplacementVersionDeviceTypes
        NoFileSpecified
        NewFileExitsChecker_CRC
        InvalidPath
        CRCNotOK
        ' project
        eInvalidXML
    End Enum

End Class
