Namespace My.Resources

    ''' <summary>
    ''' The runtime configuration prompts (__StandardMessages.resx); public, so that 035 reads them too.
    ''' </summary>
    Public Class __StandardMessages
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("IxtaLin.__StandardMessages", GetType(__StandardMessages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Public Shared Property Culture As Global.System.Globalization.CultureInfo

        Public Shared ReadOnly Property RCC_0100() As String
            Get
                Return ResourceManager.GetString("RCC_0100", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0100_T() As String
            Get
                Return ResourceManager.GetString("RCC_0100_T", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0101() As String
            Get
                Return ResourceManager.GetString("RCC_0101", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0110() As String
            Get
                Return ResourceManager.GetString("RCC_0110", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0120() As String
            Get
                Return ResourceManager.GetString("RCC_0120", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0121() As String
            Get
                Return ResourceManager.GetString("RCC_0121", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0122() As String
            Get
                Return ResourceManager.GetString("RCC_0122", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0130() As String
            Get
                Return ResourceManager.GetString("RCC_0130", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0131() As String
            Get
                Return ResourceManager.GetString("RCC_0131", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0132() As String
            Get
                Return ResourceManager.GetString("RCC_0132", Culture)
            End Get
        End Property

        Public Shared ReadOnly Property RCC_0140() As String
            Get
                Return ResourceManager.GetString("RCC_0140", Culture)
            End Get
        End Property
    End Class
End Namespace
