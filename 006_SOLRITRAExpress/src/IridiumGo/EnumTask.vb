Namespace IridiumGo

    ''' <summary>
    ''' The tasks the program asks the device to perform (sdk_task_request_t.taskID).
    ''' </summary>
    Public Enum EnumTask
        SetParameters = 1
        SetState = 2
        PowerOnGPS = 3
    End Enum

    ''' <summary>
    ''' The overall error code of a device reply; 0 is success.
    ''' </summary>
    Public Enum Esdk_result
        success = 0
    End Enum

End Namespace
