' Stand-in for the LumenWorks CSV reader, which no package registry here serves: only the members
' that clsImportICIS calls. The parsing itself is handed on to CsvHelper.
Imports System.Globalization
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration

Namespace LumenWorks.Framework.IO.Csv

    Public Class CsvReader
        Implements IDisposable

        Private ReadOnly _Parser As CsvParser
        Private _Headers As String()
        Private _Record As String()
        Private _RecordIndex As Long = -1

        Public Sub New(ByVal reader As TextReader, ByVal hasHeaders As Boolean, ByVal delimiter As Char, ByVal quote As Char,
                       ByVal escape As Char, ByVal comment As Char, ByVal trimSpaces As Boolean, ByVal bufferSize As Integer)
            Dim config As New CsvConfiguration(CultureInfo.InvariantCulture) With {
                .Delimiter = delimiter, .Quote = quote, .Escape = escape, .BufferSize = bufferSize,
                .TrimOptions = If(trimSpaces, TrimOptions.Trim, TrimOptions.None)}
            If comment <> Nothing Then
                config.AllowComments = True
                config.Comment = comment
            End If
            _Parser = New CsvParser(reader, config)
            If hasHeaders AndAlso _Parser.Read() Then _Headers = _Parser.Record
        End Sub

        Public Function GetFieldHeaders() As String()
            Return _Headers
        End Function

        Public ReadOnly Property FieldCount() As Integer
            Get
                ' Without headers _Headers stays Nothing, so this throws NullReferenceException in
                ' this stub, whereas LumenWorks reads the first record and counts its fields.
                Return _Headers.Length
            End Get
        End Property

        ''' <summary>0 for the first record after the headers.</summary>
        Public ReadOnly Property CurrentRecordIndex() As Long
            Get
                Return _RecordIndex
            End Get
        End Property

        Public Function ReadNextRecord() As Boolean
            If Not _Parser.Read() Then Return False
            _Record = _Parser.Record
            _RecordIndex += 1
            Return True
        End Function

        Default Public ReadOnly Property Item(ByVal field As Integer) As String
            Get
                If field >= _Record.Length Then Throw New MissingFieldCsvException(String.Format("Record {0} has no field {1}", _RecordIndex, field))
                Return _Record(field)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _Parser.Dispose()
        End Sub

    End Class

    Public Class MissingFieldCsvException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
