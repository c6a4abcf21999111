' Stand-in for the ADODB COM library (see README): the enums that the code names, with ADO's own values.

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
    adUseClientBatch = 3
End Enum

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockOptimistic = 3
End Enum

Public Enum CommandTypeEnum
    adCmdUnspecified = -1
    adCmdText = 1
End Enum

Public Enum DataTypeEnum
    adInteger = 3
    adDouble = 5
    adBigInt = 20
    adVarChar = 200
    adVarWChar = 202
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Enum StreamTypeEnum
    adTypeBinary = 1
    adTypeText = 2
End Enum
