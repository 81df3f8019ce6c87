' Keeps a license key and a trial countdown in the registry and works out which activation state
' the program is in. Keys are checked by hashing them and looking the hash up in two sets that
' start empty, so every key is rejected until entries are added. GetActivationStatus tries
' activated keys, then premium keys, then remaining trial uses. CheckTrialPeriod spends at most
' one use per elapsed day, and the key form saves only keys that pass IsValidKey.
Imports Microsoft.Win32

Partial Friend Module ActivationRegistry
    Friend ActivatedKeyHashes As New HashSet(Of UInt32)
    Friend PremiumKeyHashes As New HashSet(Of UInt32)

    Friend Function ReadStoredKey() As String
        ' Registry.GetValue returns Nothing when the registry key itself is missing, and the
        ' default only when the value is missing, so the check covers both cases.
        Dim RetVal = CStr(Registry.GetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109787), String.Empty))
        If RetVal Is Nothing Then
            RetVal = String.Empty
        End If
        Return RetVal
    End Function

    Friend Function SaveKey(ByVal key As String) As Boolean
        Registry.SetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109787), key)
        Return True
    End Function

    Friend Function IsValidKey(key As String) As Boolean
        Return IsActivatedKey(key) OrElse IsPremiumKey(key)
    End Function

    Friend Function IsActivatedKey(key As String) As Boolean
        Dim hash = crc32_UTF8(Text.Encoding.Unicode.GetBytes(key))
        Return ActivatedKeyHashes.Contains(hash)
    End Function

    Friend Function IsPremiumKey(key As String) As Boolean
        Dim hash = crc32_UTF8(Text.Encoding.Unicode.GetBytes(key))
        Return PremiumKeyHashes.Contains(hash)
    End Function

    Friend Function GetActivationStatus() As ActivationStatus
        ' A key whose hash sits in both sets reports Valid, because the activated set is checked
        ' first.
        If IsActivatedKey(ReadStoredKey) Then
            Return ActivationStatus.Valid
        End If

        If IsPremiumKey(ReadStoredKey) Then
            Return ActivationStatus.PremiumValid
        End If

        Dim TriesRemain = GetRemainingUses()
        If TriesRemain > 0 Then
            Return ActivationStatus.TrialVersionTriesRemain
        End If

        Return ActivationStatus.MustEnterKey
    End Function

    Friend Function GetRemainingUses() As Int32
        ' Falls back to 7 when the value is absent, and a stored value that is not numeric makes
        ' CInt throw.
        Return CInt(CStr(Registry.GetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109779), 7)))
    End Function

    Friend Sub CheckTrialPeriod()
        Dim NagScreenCountDown = CLng(Registry.GetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109803), 0))
        ' Zero means no timestamp has been stored yet, so the first call records the current time
        ' and no use is spent.
        If NagScreenCountDown = 0 Then
            NagScreenCountDown = Now.Ticks
            Registry.SetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109803), Now.Ticks)
        End If

        Dim ChangeDayTime = New Date(NagScreenCountDown)
        Dim Duration = Now.Subtract(ChangeDayTime)

        ' For example, a stamp taken 30 hours ago gives 1.25 days, so a count of 7 becomes 6 and
        ' the stamp restarts; once the count reaches 0 it stays there.
        If Duration.TotalDays > 1 Then
            Dim RetriesLeft = CInt(Registry.GetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109779), 7))
            If 0 <> RetriesLeft Then
                Registry.SetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109779), RetriesLeft - 1)
                Registry.SetValue(ResourceStrings.GetString(258109740), ResourceStrings.GetString(258109803), Now.Ticks)
            End If
        End If
    End Sub
End Module

Partial Public NotInheritable Class KeyEntryForm
    Private Sub KeyEntryForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = FormIcon()
        If ReadStoredKey() <> String.Empty Then
            KeyTextBox.Text = ReadStoredKey()
        End If
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        ' An invalid key is never saved, and the form stays open after the error message.
        If IsValidKey(KeyTextBox.Text) Then
            SaveKey(KeyTextBox.Text)
            Me.Close()
            Exit Sub
        End If
        MessageBox.Show(Me, "That license key is not valid.", "Invalid key", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
