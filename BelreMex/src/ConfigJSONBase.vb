''' <summary>
''' Reads and writes a config as a JSON file. A relative file name lies beside the program (the
''' AppDomain base directory). A missing or unreadable file gives a not-OK result with the reason in
''' mInfo, not an exception.
''' </summary>
Public Class ConfigJSONBase(Of T As Class)
    Public Shared Function read(pFile As String) As HandleInfoResult(Of T)
        Try
            Dim xValue As T = JsonConvert.DeserializeObject(Of T)(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pFile)))
            If xValue Is Nothing Then Return HandleInfoResult(Of T).createNotOKResult(EMHandleResult.handleFail, "配置文件为空:" & pFile)
            Return HandleInfoResult(Of T).createOKResult(xValue)
        Catch ex As Exception
            Return HandleInfoResult(Of T).createNotOKResult(EMHandleResult.handleFail, "读取配置文件失败:" & ex.Message)
        End Try
    End Function

    Public Shared Function write(pValue As T, pFile As String) As HandleResult(Of String)
        Try
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pFile), JsonConvert.SerializeObject(pValue, Newtonsoft.Json.Formatting.Indented))
            Return HandleResult(Of String).mOKResult
        Catch ex As Exception
            Return HandleResult(Of String).createNotOKResult(EMHandleResult.handleFail, "写入配置文件失败:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The list is keyed by each item's own key, for ConfigRalteRia its lineCode.
    ''' </summary>
    Public Shared Function readSortedList(pFile As String) As HandleInfoResult(Of SortedList(Of String, T))
        Return ConfigJSONBase(Of SortedList(Of String, T)).read(pFile)
    End Function

    Public Shared Function writeSortedList(pList As SortedList(Of String, T), pFile As String) As HandleResult(Of String)
        Return ConfigJSONBase(Of SortedList(Of String, T)).write(pList, pFile)
    End Function
End Class
