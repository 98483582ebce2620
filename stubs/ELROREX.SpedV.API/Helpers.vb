' Replaces the maker's client library ELROREX.SpedV.API, which is not to be had: its helpers.
Imports Newtonsoft.Json.Linq

Namespace Helpers
    ''' <summary>Settings as one JSON object of keys such as "server.ip" and their values.</summary>
    Public Class JSONKeyValue
        Private ReadOnly values As JObject

        Public Sub New(json As String)
            values = JObject.Parse(json)
        End Sub

        Public Function GetValue(Of T)(key As String, defaultValue As T) As T
            Dim token = values(key)
            Return If(token Is Nothing, defaultValue, token.ToObject(Of T)())
        End Function

        Public Sub SetValue(Of T)(key As String, value As T)
            values(key) = JToken.FromObject(value)
        End Sub

        Public Function ToJson() As String
            Return values.ToString()
        End Function
    End Class

    Public Module Checking
        ''' <summary>True when the version that url & "version.txt" names is newer than the one in
        ''' folder's version.txt (none installed: 0.0). An update server that can't be reached: False.</summary>
        Public Function UpdateAvailable(folder As String, url As String) As Boolean
            Try
                Dim installed = IO.Path.Combine(folder, "version.txt")
                Dim local = If(IO.File.Exists(installed), IO.File.ReadAllText(installed), "0.0")
                Using web As New Net.WebClient
                    Return New Version(web.DownloadString(url & "version.txt").Trim()) > New Version(local.Trim())
                End Using
            Catch
                Return False
            End Try
        End Function
    End Module
End Namespace
