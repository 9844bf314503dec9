Namespace My.Resources
    'A strongly typed resource module, for looking up the strings of Resources.resx.
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("xPhoto.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property appTitle() As String
            Get
                Return ResourceManager.GetString("appTitle")
            End Get
        End Property

        Friend ReadOnly Property msgDriveOccupied() As String
            Get
                Return ResourceManager.GetString("msgDriveOccupied")
            End Get
        End Property

        Friend ReadOnly Property msgExitUnexceptedly() As String
            Get
                Return ResourceManager.GetString("msgExitUnexceptedly")
            End Get
        End Property

        Friend ReadOnly Property btnScan() As String
            Get
                Return ResourceManager.GetString("btnScan")
            End Get
        End Property

        Friend ReadOnly Property btnPause() As String
            Get
                Return ResourceManager.GetString("btnPause")
            End Get
        End Property

        Friend ReadOnly Property btnResume() As String
            Get
                Return ResourceManager.GetString("btnResume")
            End Get
        End Property

        Friend ReadOnly Property msgScanning() As String
            Get
                Return ResourceManager.GetString("msgScanning")
            End Get
        End Property

        Friend ReadOnly Property msgProgress() As String
            Get
                Return ResourceManager.GetString("msgProgress")
            End Get
        End Property

        Friend ReadOnly Property msgScanDone() As String
            Get
                Return ResourceManager.GetString("msgScanDone")
            End Get
        End Property

        Friend ReadOnly Property msgScanFailed() As String
            Get
                Return ResourceManager.GetString("msgScanFailed")
            End Get
        End Property

        Friend ReadOnly Property msgScanPaused() As String
            Get
                Return ResourceManager.GetString("msgScanPaused")
            End Get
        End Property

        Friend ReadOnly Property msgRecovered() As String
            Get
                Return ResourceManager.GetString("msgRecovered")
            End Get
        End Property
    End Module
End Namespace
