''' <summary>
''' The values and helpers that the settings window shares with the service: programname and
''' PassToEncrypt hold the same values as in SendSMS.
''' </summary>
Public Module PublicVar
    Public programname As String = "Taqnyat"
    Public PassToEncrypt As String = "INI_PASSPHRASE_PLACEHOLDER"

    ''' <summary>
    ''' Appends an entry to the day's Log file in the application folder, laid out as the service's
    ''' ErrorLog. Write failures are swallowed, so logging never throws into the caller.
    ''' </summary>
    Public Sub ErrorLog(ByVal ErrDesc As String, ByVal ErrModule As String, ByVal ErrForm As String, ByVal ErrNum As Integer)
        Try
            Dim Log As String = ""

            Log = "==================================================================================================="
            Log += vbCrLf & "Error Number: " & ErrNum
            Log += vbCrLf & "Error Description: " & ErrDesc
            Log += vbCrLf & "Error Module: " & ErrModule
            Log += vbCrLf & "Error Form: " & ErrForm

            Log += vbCrLf & "==================================================================================================="
            File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "\Log" & DateTime.Now.Year.ToString & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & ".txt", Log + vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Function EncodeString(ByVal TextToEncode As String, ByVal Pass As String) As String
        Dim Obj3Des As New Simple3Des(Pass)
        Return Obj3Des.EncryptData(TextToEncode)
    End Function

    ''' <summary>
    ''' Only a CryptographicException is caught and logged. It yields an empty string, so that
    ''' setting reads as unset.
    ''' </summary>
    Function DecodeString(ByVal TextToDecode As String, ByVal Pass As String) As String
        Dim Obj3Des As New Simple3Des(Pass)
        Try
            Return Obj3Des.DecryptData(TextToDecode)
        Catch ex As System.Security.Cryptography.CryptographicException
            ErrorLog(ex.ToString, "DecodeString", "PublicVar", 1)
            Return ""
        End Try
    End Function
End Module
