Namespace My.Resources
    ''' <summary>
    ''' The message strings of Resource.resx, read in the current UI culture (Resource.fr.resx in French).
    ''' </summary>
    Friend Module Resource
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("HoWiGS.Resource", GetType(Resource).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property noPort As String
            Get
                Return ResourceManager.GetString("noPort")
            End Get
        End Property

        Friend ReadOnly Property scanError As String
            Get
                Return ResourceManager.GetString("scanError")
            End Get
        End Property

        Friend ReadOnly Property LoadGCodeFile As String
            Get
                Return ResourceManager.GetString("LoadGCodeFile")
            End Get
        End Property

        Friend ReadOnly Property ConnectFirst_ As String
            Get
                Return ResourceManager.GetString("ConnectFirst_")
            End Get
        End Property

        Friend ReadOnly Property startStreaming As String
            Get
                Return ResourceManager.GetString("startStreaming")
            End Get
        End Property

        Friend ReadOnly Property softReset As String
            Get
                Return ResourceManager.GetString("softReset")
            End Get
        End Property

        Friend ReadOnly Property ErrorStreamingMultiLine As String
            Get
                Return ResourceManager.GetString("ErrorStreamingMultiLine")
            End Get
        End Property

        Friend ReadOnly Property gotoStock0 As String
            Get
                Return ResourceManager.GetString("gotoStock0")
            End Get
        End Property

        Friend ReadOnly Property ErrorGotoZero As String
            Get
                Return ResourceManager.GetString("ErrorGotoZero")
            End Get
        End Property

        Friend ReadOnly Property StopHeater As String
            Get
                Return ResourceManager.GetString("StopHeater")
            End Get
        End Property

        Friend ReadOnly Property StartHeater As String
            Get
                Return ResourceManager.GetString("StartHeater")
            End Get
        End Property

        Friend ReadOnly Property EndOfJob As String
            Get
                Return ResourceManager.GetString("EndOfJob")
            End Get
        End Property

        Friend ReadOnly Property EmergencySTOP As String
            Get
                Return ResourceManager.GetString("EmergencySTOP")
            End Get
        End Property

        Friend ReadOnly Property ClearAlarm As String
            Get
                Return ResourceManager.GetString("ClearAlarm")
            End Get
        End Property

        Friend ReadOnly Property PauseStop As String
            Get
                Return ResourceManager.GetString("PauseStop")
            End Get
        End Property

        Friend ReadOnly Property Pause As String
            Get
                Return ResourceManager.GetString("Pause")
            End Get
        End Property

        Friend ReadOnly Property _Resume As String
            Get
                Return ResourceManager.GetString("_Resume")
            End Get
        End Property

        Friend ReadOnly Property about_version As String
            Get
                Return ResourceManager.GetString("about_version")
            End Get
        End Property

        Friend ReadOnly Property unableOpeningLink As String
            Get
                Return ResourceManager.GetString("unableOpeningLink")
            End Get
        End Property

        Friend ReadOnly Property _Error As String
            Get
                Return ResourceManager.GetString("_Error")
            End Get
        End Property

        Friend ReadOnly Property Language As String
            Get
                Return ResourceManager.GetString("Language")
            End Get
        End Property

        Friend ReadOnly Property LoadedwithSwap As String
            Get
                Return ResourceManager.GetString("LoadedwithSwap")
            End Get
        End Property

        Friend ReadOnly Property Loaded_StandardGcode As String
            Get
                Return ResourceManager.GetString("Loaded_StandardGcode")
            End Get
        End Property

        Friend ReadOnly Property ExecutingSpecialMove As String
            Get
                Return ResourceManager.GetString("ExecutingSpecialMove")
            End Get
        End Property

        Friend ReadOnly Property Connect As String
            Get
                Return ResourceManager.GetString("Connect")
            End Get
        End Property

        Friend ReadOnly Property Disconnect As String
            Get
                Return ResourceManager.GetString("Disconnect")
            End Get
        End Property

        Friend ReadOnly Property connectionDone As String
            Get
                Return ResourceManager.GetString("connectionDone")
            End Get
        End Property

        Friend ReadOnly Property machineReady_ As String
            Get
                Return ResourceManager.GetString("machineReady_")
            End Get
        End Property
    End Module
End Namespace
