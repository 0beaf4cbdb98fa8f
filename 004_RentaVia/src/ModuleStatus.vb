''' <summary>
''' The codes that UpDateFile's CopyUpDateFiles and DeleteUpDateFiles leave in CopyStatus.
''' </summary>
Public Enum ModuleStatus
    OK = 0                  'no error
    NoInstallSource = 1     'the copy source was not transferred
    CheckSumError = 2       'MD5 does not match
    MakeDirError = 3        'the destination folder cannot be made
    WriteError = 4          'the file is in use or write-protected
    DeleteError = 128       'DELETEFILE failed
    DirDeleteError = 129    'DELETEDIR failed
End Enum
