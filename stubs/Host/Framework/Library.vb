' Stand-in for the shell's helper libraries: validation results and GZip-compressed data contracts.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization

Namespace Microsoft.Practices.EnterpriseLibrary.Validation

    Public Class ValidationResult
        ''' <summary>
        ''' This stub builds a result from the message alone. Enterprise Library's ValidationResult
        ''' constructor also takes the target, key, tag and validator, and this stub keeps none of
        ''' them.
        ''' </summary>
        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class

    Public Class ValidationResults
        Implements IEnumerable(Of ValidationResult)

        Private ReadOnly _results As New List(Of ValidationResult)

        Public Sub AddResult(result As ValidationResult)
            _results.Add(result)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _results.Count = 0
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ValidationResult) Implements IEnumerable(Of ValidationResult).GetEnumerator
            Return _results.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Microsoft.ServiceModel.Samples

    ''' <summary>Serializes a data contract with DataContractSerializer and GZip-compresses it, and back.</summary>
    Public Class GZipCompression(Of T)
        Implements IDisposable

        Private ReadOnly _serializer As New DataContractSerializer(GetType(T))

        Public Function Compress(value As T) As Byte()
            Using buffer As New MemoryStream()
                Using zip As New GZipStream(buffer, CompressionMode.Compress)
                    _serializer.WriteObject(zip, value)
                End Using
                Return buffer.ToArray()
            End Using
        End Function

        Public Function Decompress(data As Byte()) As T
            Using zip As New GZipStream(New MemoryStream(data), CompressionMode.Decompress)
                Return DirectCast(_serializer.ReadObject(zip), T)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
