' Stand-in for the KBCsv library (CSV reading and writing); written from its callers in src/ImportExport.xaml.vb.
' Reading is done by the framework's TextFieldParser.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Public Class CsvReader
    Private ReadOnly Parser As TextFieldParser

    Public Sub New(reader As TextReader)
        Parser = New TextFieldParser(reader)
        Parser.SetDelimiters(",")
        Parser.HasFieldsEnclosedInQuotes = True
        Parser.TrimWhiteSpace = False
    End Sub

    Public ReadOnly Property HeaderRecord As ReadOnlyCollection(Of String)

    Public ReadOnly Property HasMoreRecords As Boolean
        Get
            Return Not Parser.EndOfData
        End Get
    End Property

    Public Function ReadHeaderRecord() As ReadOnlyCollection(Of String)
        _HeaderRecord = ReadDataRecord()
        Return _HeaderRecord
    End Function

    ' Returns Nothing when there are no more records.
    Public Function ReadDataRecord() As ReadOnlyCollection(Of String)
        Dim fields As String() = Parser.ReadFields()
        If fields Is Nothing Then Return Nothing
        Return Array.AsReadOnly(fields)
    End Function

    Public Sub Close()
        Parser.Close()
    End Sub
End Class

Public Class CsvWriter
    Private ReadOnly Output As TextWriter
    Private Shared ReadOnly Special As Char() = {","c, """"c, ControlChars.Cr, ControlChars.Lf}

    Public Sub New(writer As TextWriter)
        Output = writer
    End Sub

    ' True: every field is put in quotes; False: only fields that need them.
    Public Property ForceDelimit As Boolean

    Public Sub WriteRecord(ParamArray values As String())
        For i As Integer = 0 To values.Length - 1
            If i > 0 Then Output.Write(","c)
            If ForceDelimit OrElse values(i).IndexOfAny(Special) >= 0 Then
                Output.Write("""" & values(i).Replace("""", """""") & """")
            Else
                Output.Write(values(i))
            End If
        Next
        Output.WriteLine()
    End Sub

    Public Sub Close()
        Output.Close()
    End Sub
End Class
