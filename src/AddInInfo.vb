''' <summary>
''' The add-in's file system and application information (its folder), under the names the code uses.
''' </summary>
Friend Module AddInInfo
    Friend ReadOnly Property FileUtilities As Microsoft.VisualBasic.Devices.Computer
        Get
            Return My.Computer
        End Get
    End Property

    Friend ReadOnly Property cik As Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        Get
            Return My.Application
        End Get
    End Property
End Module
