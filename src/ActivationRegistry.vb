Partial Module ActivationRegistry

    ''' <summary>
    ''' Both tables stay Nothing until assigned.
    ''' </summary>
    Private PrimaryTable As UInteger()
    Private SecondaryTable As UInteger()

End Module
