' Part of the stand-ins: reads the feed file named by FEED_FILE, "name=value" lines.
Friend Module FeedFile

    Public ReadOnly Property Path As String
        Get
            Return Environment.GetEnvironmentVariable("FEED_FILE")
        End Get
    End Property

    ''' <summary>The feed as name to value; empty when the file is missing.</summary>
    Public Function Read() As Dictionary(Of String, String)
        Dim feed As New Dictionary(Of String, String)
        If Path Is Nothing OrElse Not File.Exists(Path) Then Return feed
        Try
            For Each line As String In File.ReadAllLines(Path)
                Dim separator As Integer = line.IndexOf("="c)
                If separator > 0 Then feed(line.Substring(0, separator)) = line.Substring(separator + 1)
            Next
        Catch ex As IOException
            ' The file is being rewritten; the next look reads it.
        End Try
        Return feed
    End Function
End Module
