' Stand-in for the Duo Auth API client: the Duo service is a sign-in service, not rebuilt here.
' It answers in process from its data file (setting DuoDataFile: its keys, and its users with their passcodes and
' devices, each device with the answer it gives to a push or a call) and delivers each SMS passcode as a line
' (number, passcode) appended to its outbox file (setting DuoSmsOutbox). Paths are relative to the site's folder.
Namespace Duo

    Public Class DuoApi

        Private Shared ReadOnly Answers As New Dictionary(Of String, String)
        Private Shared ReadOnly Polled As New HashSet(Of String)
        Private Shared ReadOnly SentPasscodes As New List(Of String)
        Private Shared ReadOnly Generator As New Random()

        Private ReadOnly IKey As String
        Private ReadOnly SKey As String

        ''' <summary>
        ''' Host is ignored and nothing goes over the network, unlike the real Duo client, which
        ''' sends signed HTTPS requests to that host.
        ''' </summary>
        Public Sub New(ByVal IKey As String, ByVal SKey As String, ByVal Host As String)
            Me.IKey = IKey
            Me.SKey = SKey
        End Sub

        Private Shared Function SettingPath(ByVal Name As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings(Name))
        End Function

        Public Function JSONApiCall(Of T)(ByVal Method As String, ByVal ApiPath As String, ByVal Parameters As Dictionary(Of String, String)) As T
            Dim Data = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(SettingPath("DuoDataFile")))
            If IKey <> Data("ikey") OrElse SKey <> Data("skey") Then
                Throw New UnauthorizedAccessException("Invalid integration key or secret key")
            End If

            Dim Users As Dictionary(Of String, Object) = Data("users")
            Dim Response As New Dictionary(Of String, Object)

            SyncLock Answers
                Select Case Method & " " & ApiPath
                    Case "POST /auth/v2/preauth"
                        If Users.ContainsKey(Parameters("username")) Then
                            Dim Devices As New ArrayList
                            For Each Device As Dictionary(Of String, Object) In Users(Parameters("username"))("devices")
                                Dim Shown As New Dictionary(Of String, Object)(Device)
                                Shown.Remove("answer")
                                Devices.Add(Shown)
                            Next
                            Response("result") = "auth"
                            Response("devices") = Devices
                        Else
                            Response("result") = "enroll"
                        End If

                    Case "POST /auth/v2/auth"
                        Response("txid") = Authenticate(Parameters("username"), Users(Parameters("username")), Parameters)

                    Case "GET /auth/v2/auth_status"
                        Dim TxID = Parameters("txid")
                        ' The first status poll of a transaction gives waiting whatever the
                        ' device's answer, unlike the real service, which reports the
                        ' transaction's current state.
                        Response("result") = If(Polled.Add(TxID), "waiting", Answers(TxID))

                    Case Else
                        Throw New ArgumentException("Unknown API call " & Method & " " & ApiPath)
                End Select
            End SyncLock

            Return CType(CObj(Response), T)
        End Function

        Private Function Authenticate(ByVal Username As String, ByVal User As Dictionary(Of String, Object), ByVal Parameters As Dictionary(Of String, String)) As String
            Dim TxID = Guid.NewGuid().ToString()
            Dim Factor = Parameters("factor")

            If Factor = "passcode" Then
                Dim Passcode = Parameters("passcode")
                Dim Good = Passcode = User("passcode") OrElse SentPasscodes.Remove(Username & " " & Passcode)
                Answers(TxID) = If(Good, "allow", "deny")
                Polled.Add(TxID)
                Return TxID
            End If

            For Each Device As Dictionary(Of String, Object) In User("devices")
                If (Parameters("device") = "auto" OrElse Parameters("device") = Device("device")) AndAlso Device("capabilities").Contains(Factor) Then
                    If Factor = "sms" Then
                        Dim Passcode = Generator.Next(100000, 1000000).ToString()
                        SentPasscodes.Add(Username & " " & Passcode)
                        File.AppendAllText(SettingPath("DuoSmsOutbox"), Device("number") & " " & Passcode & Environment.NewLine)
                        Answers(TxID) = "waiting"
                    Else
                        Answers(TxID) = Device("answer")
                    End If
                    Return TxID
                End If
            Next

            Throw New InvalidOperationException("User has no capable device for " & Factor)
        End Function

    End Class

End Namespace
