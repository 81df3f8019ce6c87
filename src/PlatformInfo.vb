''' <summary>
''' Supplies the application's build number shifted down by 6200, and two strings looked up in
''' ResourceStrings by fixed integer keys.
''' </summary>
Module PlatformInfo
    ''' <summary>
    ''' A build below 6200 gives a negative result.
    ''' </summary>
    Friend Function GetBuildNumber() As Integer
        ' Result is the build minus 6200, so build 9200 yields 3000.
        Return My.Application.Info.Version.Build - 6200
    End Function

    Friend Function GetFirstLookupString() As String
        Return ResourceStrings.GetString(258108769)
    End Function

    Friend Function GetSecondLookupString() As String
        Return ResourceStrings.GetString(258109717)
    End Function

End Module
