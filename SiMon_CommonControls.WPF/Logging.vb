Imports SiMon_Logging

''' <summary>
''' Log for this library: console and the file Log/SiMon_CommonControls.WPF.log beside the program.
''' </summary>
Friend Module Logging

    Private ReadOnly _Logger As New clsMainLogger(True, True, "SiMon_CommonControls.WPF", clsMainLogger.LoggerPlatform.Wpf, True)

    Sub LogError(ex As Exception)
        _Logger.LogError(ex)
    End Sub

    Sub LogInfo(info As String)
        _Logger.LogInfo(info)
    End Sub

End Module
