' Loads a dataset of model rows and matches file names against each row's colTS_Guide regular
' expression, recording the full file path in colTS_Path; Save writes the dataset back out with
' its schema. The constructor loads the data only when the file or its ".enc" form exists, so
' ModelTable can stay Nothing, and then MatchTSGuide's loop throws, is logged and returns False.
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Text.RegularExpressions

Public Class OEMData
    Friend ModelTable As DataTable
    Friend DataStore As DataSet
    Friend FilePath As String
    Public Sub New(ByVal fileName As String)
        Try
            FilePath = fileName
            DataStore = New DataSet
            If File.Exists(FilePath) Or File.Exists(FilePath & ".enc") Then
                DataStore.ReadXml(XmlEncryption.DecryptXml(FilePath), XmlReadMode.Auto)
                ModelTable = DataStore.Tables("Model")
                ' Adds the path column when the stored data lacks it, so the assignment in
                ' MatchTSGuide always has a column to write to.
                If ModelTable.Columns("colTS_Path") Is Nothing Then
                    ModelTable.Columns.Add(New DataColumn("colTS_Path", System.Type.GetType("System.String")))
                End If
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public Function MatchTSGuide(ByVal fileName As String, ByVal path As String) As Boolean
        Dim retVal As Boolean = False
        Try
            For i As Integer = 0 To ModelTable.Rows.Count - 1
                ' Rows with an empty pattern are skipped.
                If Not ModelTable.Rows(i).Item("colTS_Guide").ToString.Equals(String.Empty) Then
                    ' Matching ignores case and whitespace inside the pattern, and a pattern match
                    ' anywhere in the name counts.
                    Dim Regex As New Regex(ModelTable.Rows(i).Item("colTS_Guide").ToString, RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)
                    If Regex.Match(fileName).Success Then
                        ' A later matching file overwrites an earlier one, so each row keeps the
                        ' last match; for example, path "D:\Docs" and file "guide.pdf" store
                        ' "D:\Docs\guide.pdf".
                        ModelTable.Rows(i).Item("colTS_Path") = path & "\" & fileName
                        retVal = True
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        Return retVal
    End Function

    Public Sub Save()
        Try
            If Not DataStore Is Nothing Then
                DataStore.Tables("Model").AcceptChanges()
                DataStore.AcceptChanges()
                Dim str As New System.Text.StringBuilder
                Dim out As New System.IO.StringWriter(str)
                DataStore.WriteXml(out, XmlWriteMode.WriteSchema)
                XmlEncryption.EncryptXML(FilePath, str.ToString)
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
End Class
