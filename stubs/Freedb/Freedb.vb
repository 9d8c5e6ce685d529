' Stand-in for the Freedb CDDB client library: no server can be reached, so every query answers CDDB's "202" (no match).
Namespace Freedb

    Public Class FreedbHelper
        Public Property UserName As String
        Public Property Hostname As String
        Public Property ClientName As String
        Public Property Version As String

        Public Sub SetDefaultSiteAddress(siteAddress As String)
        End Sub

        ' "202" = no match found: the results stay as passed in and the collection stays empty.
        Public Function Query(querystring As String, ByRef queryResult As QueryResult, ByRef queryResultsColl As QueryResultCollection) As String
            Return "202"
        End Function

        ' "401" = entry not found: cdEntry stays as passed in.
        Public Function Read(qr As QueryResult, ByRef cdEntry As CDEntry) As String
            Return "401"
        End Function
    End Class

    Public Class QueryResult
        Public ReadOnly Property Title As String = ""
        Public ReadOnly Property Artist As String = ""
        Public ReadOnly Property Category As String = ""
    End Class

    Public Interface IQueryResultEnumerator
        Function MoveNext() As Boolean
        ReadOnly Property Current As QueryResult
    End Interface

    Public Class QueryResultCollection
        Private ReadOnly items As New List(Of QueryResult)

        Public Function GetEnumerator() As IQueryResultEnumerator
            Return New Enumerator(items)
        End Function

        Private Class Enumerator
            Implements IQueryResultEnumerator
            Private ReadOnly items As List(Of QueryResult)
            Private index As Integer = -1
            Public Sub New(items As List(Of QueryResult))
                Me.items = items
            End Sub
            Public Function MoveNext() As Boolean Implements IQueryResultEnumerator.MoveNext
                index += 1
                Return index < items.Count
            End Function
            Public ReadOnly Property Current As QueryResult Implements IQueryResultEnumerator.Current
                Get
                    Return items(index)
                End Get
            End Property
        End Class
    End Class

    Public Class Track
        Public ReadOnly Property Title As String = ""
    End Class

    Public Class TrackCollection
        Private ReadOnly items As New List(Of Track)
        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class CDEntry
        Public ReadOnly Property Genre As String = ""
        Public ReadOnly Property Year As String = ""
        Public ReadOnly Property Tracks As New TrackCollection
    End Class

End Namespace
