''' <summary>
''' The system configuration (the settings table by key, through CommonMethods' GetSettings and
''' SetSettings) and the fee earner labels that follow it.
''' </summary>
Public Class SharedProc

    Private Shared msFeeEarnerLabel As String

    ''' <summary>The key's value; an empty string when there is none or it cannot be read.</summary>
    Public Shared Function GetConfigurationSetting(ByVal sKey As String) As String
        Return CommonMethods.GetSystemSettings(sKey)
    End Function

    Public Shared Sub SetConfigurationSetting(ByVal sKey As String, ByVal sValue As String)
        CommonMethods.SetSystemSettings(sKey, sValue)
    End Sub

    ''' <summary>
    ''' The term used for a fee earner: the FeeEarnerLabel setting, or "Fee Earner" when it is not set.
    ''' Read once, like the other labels.
    ''' </summary>
    Public Shared ReadOnly Property FeeEarnerLabel As String
        Get
            If String.IsNullOrEmpty(msFeeEarnerLabel) Then
                msFeeEarnerLabel = GetConfigurationSetting("FeeEarnerLabel")
                If String.IsNullOrEmpty(msFeeEarnerLabel) Then msFeeEarnerLabel = "Fee Earner"
            End If
            Return msFeeEarnerLabel
        End Get
    End Property

    ''' <summary>The initials of FeeEarnerLabel: "FE" for "Fee Earner".</summary>
    Public Shared ReadOnly Property FELabel As String
        Get
            Return String.Join("", Initials())
        End Get
    End Property

    ''' <summary>The initials of FeeEarnerLabel with slashes: "F/E" for "Fee Earner".</summary>
    Public Shared ReadOnly Property FSlashELabel As String
        Get
            Return String.Join("/", Initials())
        End Get
    End Property

    Private Shared Function Initials() As String()
        Return FeeEarnerLabel.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Substring(0, 1).ToUpper).ToArray
    End Function

End Class
