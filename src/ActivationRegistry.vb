''' <summary>
''' Lists four activation states and computes a standard CRC-32 of a byte array using a 256-entry
''' lookup table that is built on the first call and reused afterwards.
''' </summary>
Friend Enum ActivationStatus
    Valid
    PremiumValid
    TrialVersionTriesRemain
    MustEnterKey
End Enum

Partial Module ActivationRegistry

    ''' <summary>
    ''' Stays Nothing until the first crc32_UTF8 call fills it.
    ''' </summary>
    Private PrimaryTable As UInteger()
    Private SecondaryTable As UInteger()

    ''' <summary>
    ''' The standard CRC-32 (reflected polynomial EDB88320) of the bytes. Its table is built once.
    ''' </summary>
    Friend Function crc32_UTF8(ByVal bytes As Byte()) As UInt32
        If PrimaryTable Is Nothing Then
            Dim table As UInteger() = New UInteger(255) {}
            For index As UInteger = 0 To 255
                Dim value As UInteger = index
                ' Each entry is its index pushed through eight reflected shift-and-xor steps.
                For bit As Integer = 0 To 7
                    If (value And 1UI) <> 0 Then
                        value = &HEDB88320UI Xor (value >> 1)
                    Else
                        value >>= 1
                    End If
                Next
                table(CInt(index)) = value
            Next
            PrimaryTable = table
        End If
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each b As Byte In bytes
            ' The low byte of the running CRC, xored with the input byte, selects the table entry.
            crc = PrimaryTable(CInt((crc Xor b) And &HFFUI)) Xor (crc >> 8)
        Next
        ' For empty input the result is 0, because FFFFFFFF xor FFFFFFFF is 0.
        Return crc Xor &HFFFFFFFFUI
    End Function

End Module
