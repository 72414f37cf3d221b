Imports System.Collections.ObjectModel

Namespace Global.Sydadex.Shared

    Public Class Log

        Public Enum LevelType
            Debug
        End Enum

        Public Enum LoggerType
            DB
            Application
        End Enum

        ''' <summary>
        ''' Writes one line to Trace: the text, then each name=value pair of a procedure call.
        ''' </summary>
        Public Shared Sub WriteSPLog(Level As LevelType, Logger As LoggerType, Text As String, Names() As String, Values() As Object)
            Dim Pairs = Names.Select(Function(Name, i) $"{Name}={Values(i)}")
            Trace.WriteLine($"{Text}: {String.Join(", ", Pairs)}", $"{Level} {Logger}")
        End Sub

    End Class

    Public Module Extentions

        ''' <summary>
        ''' {"12", "15", "40"} gives 12, 15 and 40.
        ''' </summary>
        Public Function ArrayStringToCollectionLong(Values() As String) As Collection(Of Long)
            Return New Collection(Of Long)(Values.Select(Function(Value) CLng(Value)).ToList())
        End Function

    End Module

End Namespace
