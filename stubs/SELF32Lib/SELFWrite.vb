' Stand-in for the DATEV "SELF" writer COM library (SELF32Lib.SELFWrite / SELFWriteClass), which
' can't be had here. It keeps only the members the DATEV transfer calls: Open opens the output
' folder, a record is built with CreateTempSet and SetField and appended by WriteTempSet as one
' line "Record;Field=Value;..." to the file named after the Open format; Close ends the file.
' Every call returns 0 (no error) as the library does on success.
Imports System.IO
Imports System.Text

Namespace SELF32Lib

    Public Interface SELFWrite
        Function Open(ByVal sFormat As String, ByVal sName As String, ByVal sPath As String, ByVal lMode As Integer, ByVal lMaxRecords As Integer) As Integer
        Function CreateTempSet(ByVal sRecord As String) As Integer
        Function SetField(ByVal sField As String, ByVal oValue As Object, ByRef lErrCount As Integer) As Integer
        Function WriteTempSet(ByRef lErrCount As Integer) As Integer
        Sub ResetTempSet()
        Function Close() As Integer
    End Interface

    Public Class SELFWriteClass
        Implements SELFWrite

        Private moWriter As StreamWriter
        Private msRecord As String
        Private ReadOnly moFields As New StringBuilder

        Public Function Open(ByVal sFormat As String, ByVal sName As String, ByVal sPath As String, ByVal lMode As Integer, ByVal lMaxRecords As Integer) As Integer Implements SELFWrite.Open
            Directory.CreateDirectory(sPath)
            moWriter = New StreamWriter(Path.Combine(sPath, sFormat & ".txt"), True, Encoding.GetEncoding(1252))
            Return 0
        End Function

        Public Function CreateTempSet(ByVal sRecord As String) As Integer Implements SELFWrite.CreateTempSet
            msRecord = sRecord
            moFields.Clear()
            Return 0
        End Function

        Public Function SetField(ByVal sField As String, ByVal oValue As Object, ByRef lErrCount As Integer) As Integer Implements SELFWrite.SetField
            moFields.Append(";").Append(sField).Append("=").Append(Convert.ToString(oValue))
            Return 0
        End Function

        Public Function WriteTempSet(ByRef lErrCount As Integer) As Integer Implements SELFWrite.WriteTempSet
            moWriter.WriteLine(msRecord & moFields.ToString())
            moFields.Clear()
            Return 0
        End Function

        Public Sub ResetTempSet() Implements SELFWrite.ResetTempSet
            moFields.Clear()
        End Sub

        Public Function Close() As Integer Implements SELFWrite.Close
            moWriter.Close()
            moWriter = Nothing
            Return 0
        End Function
    End Class

End Namespace
