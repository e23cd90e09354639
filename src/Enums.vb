''' <summary>
''' Shared numeric codes: task states (negative values are specific errors, zero is failure,
''' positive values are success or work stages), input file kinds, and conversion priority.
''' </summary>
Public Enum EnumState
    Unknown = -99
    InvalidAction = -1
    InvalidLicense = -2
    InvalidPassword = -3
    InvalidFileFormat = -4
    InvalidInputFile = -5
    InvalidTaskFile = -6
    UserAbort = -7
    UserNotActived = -8
    Failed = 0
    Success = 1
    Checking = 2
    Processing = 3
    Downloading = 4
End Enum

Public Enum EnumFileType
    Unknown = 0
    Pdf = 1
    Doc = 2
    Xls = 3
    Ppt = 4
    Rtf = 5
End Enum

Public Enum enumConvertPriority
    Quality = 0
    Speed = 1
    ''' <summary>
    ''' Other versions' names for Quality: the cloud is tried first.
    ''' </summary>
    Accuracy = Quality
    ''' <summary>
    ''' These aliases equal Quality, so at run time the value 0 cannot tell them apart, and ToString
    ''' may return any of the three names.
    ''' </summary>
    BalanceSpeed = Quality
End Enum
