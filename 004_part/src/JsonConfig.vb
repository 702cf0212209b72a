' Reads and writes JSON configuration with Newtonsoft.Json. LoadJson parses a file into a JObject
' kept on the instance, and the indexer, GetValue and GetTokenText then query that object by path
' through SelectToken. ReadJsonFile and WriteJsonFile work straight on files and leave the stored
' object untouched.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public NotInheritable Class JsonConfig
    Private _Jtoken As JObject = Nothing
    Public FilePath As String
    Default Public ReadOnly Property Item(ByVal index As String) As String
        Get
            Dim _rt = String.Empty
            ' Until LoadJson has run, the indexer returns an empty string instead of querying.
            If _Jtoken IsNot Nothing Then
                _rt = GetTokenText(index)
            End If
            Return _rt
        End Get
    End Property
    Public Function ReadJsonFile(ByVal path As String) As AppConfig
        Using file As IO.StreamReader = IO.File.OpenText(path)
            Return JsonConvert.DeserializeObject(Of AppConfig)(file.ReadToEnd())
        End Using
    End Function
    Public Sub LoadJson(ByVal path As String)
        _Jtoken = New JObject
        Me.FilePath = path
        Using file As IO.StreamReader = IO.File.OpenText(path)
            Using reader As JsonReader = New JsonTextReader(file)
                _Jtoken = JObject.Load(reader)
            End Using
        End Using
    End Sub
    Public Sub WriteJsonFile(ByVal path As String, ByVal obj As Object)
        IO.File.WriteAllText(path, JsonConvert.SerializeObject(obj, Formatting.Indented))
    End Sub

    ''' <summary>
    ''' 获取Token对象
    ''' </summary>
    Public Function GetValue(Of T As Class)(ByVal path As String) As T
        Return JsonConvert.DeserializeObject(Of T)(_Jtoken.SelectToken(path).ToString())
    End Function
    ''' <summary>
    ''' 获取Token的值
    ''' </summary>
    Public Function GetTokenText(ByVal path As String) As String
        ' Strips carriage returns and line feeds, so an object or array token comes back on one
        ' line, while a string token gives its bare value without quotes.
        Return Regex.Replace(_Jtoken.SelectToken(path).ToString(), "[\r\n]", String.Empty)
    End Function
End Class
