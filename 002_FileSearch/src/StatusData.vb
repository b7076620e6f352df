' Keeps the time of the last configuration update in searchStatus.xml, in the same folder as the
' file name given to the constructor, and decides from it whether a new search is due.
' GetStatusLog loads that file, or builds an empty Updates table with one DateTime column.
' UpdateLastConfig stamps the time into row 0, SaveStatus optionally stamps it and writes the
' table with its schema, and NeedToSearch compares the stamp against SearchIntervalDays.
Imports System.IO
Imports System.Data

Public Class StatusData
    Friend Const UpdatesTableName As String = "Updates"
    Friend Const LastConfigUpdateColumnName As String = "CfgLastUpdate"
    Friend Const SearchIntervalDays As Integer = 30
    Friend StatusFilePath As String

    Friend StatusDataSet As DataSet

    Public Sub New(ByVal fileName As String)
        Try
            ' For "C:\App\config.xml" this gives "C:\App\searchStatus.xml"; a name with no
            ' backslash makes Substring throw, so GetStatusLog is skipped and StatusDataSet stays
            ' Nothing.
            StatusFilePath = fileName.Substring(0, fileName.LastIndexOf("\")) & "\searchStatus.xml"
            GetStatusLog()
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Private Sub GetStatusLog()
        Try
            StatusDataSet = New DataSet

            If File.Exists(StatusFilePath) Then
                StatusDataSet.ReadXml(StatusFilePath, XmlReadMode.Auto)
            Else
                Dim DT As New DataTable(UpdatesTableName)
                DT.Columns.Add(New DataColumn(LastConfigUpdateColumnName, System.Type.GetType("System.DateTime")))
                StatusDataSet.Tables.Add(DT)
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public Sub ClearSearchStatus()
        Try
            If File.Exists(StatusFilePath) Then
                File.Delete(StatusFilePath)
            End If
            ' Reloading after the delete leaves an empty table, so LastConfigUpdate falls back to
            ' its default and a search becomes due.
            Call GetStatusLog()
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public ReadOnly Property LastConfigUpdate() As DateTime
        Get
            ' With no stored row the default is one day past the interval, so NeedToSearch returns
            ' True: now minus 31 days, plus 30, is yesterday, which is before today.
            Dim d As Date = Date.Now.AddDays(-(SearchIntervalDays + 1))
            Try
                If StatusDataSet.Tables(UpdatesTableName).Rows.Count > 0 Then
                    ' Only row 0 is read; UpdateLastConfig writes into that same row instead of
                    ' adding more.
                    d = StatusDataSet.Tables(UpdatesTableName).Rows(0).Item(LastConfigUpdateColumnName)
                End If
            Catch ex As Exception
                Trace.Write(ex)
            End Try
            Return d
        End Get
    End Property

    Public Sub UpdateLastConfig()
        Try
            If StatusDataSet.Tables(UpdatesTableName).Rows.Count.Equals(0) Then
                'add a row
                Dim r As DataRow = StatusDataSet.Tables(UpdatesTableName).NewRow
                r.Item(LastConfigUpdateColumnName) = Date.Now
                StatusDataSet.Tables(UpdatesTableName).Rows.Add(r)
            Else
                StatusDataSet.Tables(UpdatesTableName).Rows(0).Item(LastConfigUpdateColumnName) = Date.Now
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public Sub SaveStatus(ByVal update As Boolean)
        Try
            If Not StatusDataSet Is Nothing Then
                If update Then UpdateLastConfig()
                StatusDataSet.AcceptChanges()

                If Not File.Exists(StatusFilePath) Then
                    File.Create(StatusFilePath).Close()
                End If

                StatusDataSet.WriteXml(StatusFilePath, XmlWriteMode.WriteSchema)
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public Function NeedToSearch() As Boolean
        Dim retVal As Boolean = False
        Try
            ' Only the dates are compared, so times of day are ignored; an update on the 1st makes
            ' a search due from the 1st plus 31 days, since day 30 compares equal and returns
            ' False.
            If Date.Compare(LastConfigUpdate.AddDays(SearchIntervalDays).Date, Date.Now().Date) < 0 Then retVal = True
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        Return retVal
    End Function
End Class
