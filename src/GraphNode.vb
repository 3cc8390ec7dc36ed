' One segment of a Footprint alignment: a stretch of the reference and of the query on one
' diagonal, ending on its last pair, or one past it where the reference ran out.
' Homology.Extend builds one from each word hit, and Homology.Footprint chains them by a
' shortest-distance search that keeps its state in Key, Distance, PreviousNode, NextNode and
' IsInTree.
Friend Class GraphNode
    Dim iRefStart, iRefEnd, iQueryStart, iQueryEnd As Integer
    Public Key As Integer
    ' Larger than any real path until the search reaches the node.
    Public Distance As Integer = Int32.MaxValue
    Public PreviousNode As Integer = -1
    ' -1 means no next node.
    Public NextNode As Integer = -1
    Public IsInTree As Boolean

    Public Sub New(ByVal RefStart As Integer, ByVal RefEnd As Integer, ByVal QueryStart As Integer, ByVal QueryEnd As Integer)
        iRefStart = RefStart
        iRefEnd = RefEnd
        iQueryStart = QueryStart
        iQueryEnd = QueryEnd
    End Sub
    Public ReadOnly Property RefStart() As Integer
        Get
            Return iRefStart
        End Get
    End Property
    Public ReadOnly Property RefEnd() As Integer
        Get
            Return iRefEnd
        End Get
    End Property
    Public ReadOnly Property QueryStart() As Integer
        Get
            Return iQueryStart
        End Get
    End Property
    Public ReadOnly Property Queryend() As Integer
        Get
            Return iQueryEnd
        End Get
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return iQueryEnd - iQueryStart
        End Get
    End Property
    ''' <summary>
    ''' The diagonal: query start minus reference start.
    ''' </summary>
    Public ReadOnly Property Offset() As Integer
        Get
            Return iQueryStart - iRefStart
        End Get
    End Property
    ''' <summary>
    ''' Cost of stepping forward to a node after this one: the bases skipped on each sequence,
    ''' plus the change of diagonal, which also costs a word when there is one.
    ''' </summary>
    Public Function DistanceNodeNode2(ByVal other As GraphNode, ByVal iWord As Integer) As Integer
        Dim shift As Integer = Math.Abs(other.Offset - Offset)
        DistanceNodeNode2 = Math.Max(other.RefStart - iRefEnd, 0) + Math.Max(other.QueryStart - iQueryEnd, 0) + shift
        If shift > 0 Then DistanceNodeNode2 += iWord
    End Function
    ''' <summary>
    ''' Cost of stepping back to a node before this one.
    ''' </summary>
    Public Function DistanceNode2Node(ByVal other As GraphNode, ByVal iWord As Integer) As Integer
        Return other.DistanceNodeNode2(Me, iWord)
    End Function
    ''' <summary>
    ''' True when other lies inside this node on both sequences.
    ''' </summary>
    Public Function InMe(ByVal other As GraphNode) As Boolean
        Return other.RefStart >= iRefStart AndAlso other.RefEnd <= iRefEnd AndAlso _
            other.QueryStart >= iQueryStart AndAlso other.Queryend <= iQueryEnd
    End Function
End Class
