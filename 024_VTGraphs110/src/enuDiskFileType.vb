' Four disk file kinds, numbered one to four, visible only within the assembly.
Option Strict Off
Option Explicit On

Friend Enum enuDiskFileType
    DISK_FILE_DATA = 1
    DISK_FILE_STATIC_DATA = 2
    DISK_FILE_PRIMARY_INDEX = 3
    DISK_FILE_NAME = 4
End Enum
