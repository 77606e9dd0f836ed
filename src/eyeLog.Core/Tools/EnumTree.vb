' Arranges the nonzero members of a flags enum into a tree, placing each member under the covering
' member with the fewest bits, and uses it to name what a bit mask holds. The constructor builds
' the tree and throws unless exactly one member ends without a parent; that root bounds Value, and
' ParseValue walks down from it naming the largest whole groups in a mask.
Namespace Tools

Public Class EnumTree

  Private mEnumType As Type
  Private mRoot As Node = Nothing
  Private mValue As ULong

  Public Sub New(ByVal enumType As Type)
    mEnumType = enumType
    BuildTree()
  End Sub

  Public ReadOnly Property RootNode() As EnumTree.Node
    Get
      Return mRoot
    End Get
  End Property

  Public Property Value() As ULong
    Get
      Return mValue
    End Get
    Set(ByVal value As ULong)
      ' A mask with any bit outside the root is ignored, leaving Value unchanged.
      Dim max As ULong = mRoot.Value
      If (value And max) = value Then
        mValue = value
      End If
    End Set
  End Property

  Private Sub BuildTree()

    Dim i, m, n As Integer
    Dim nParentless As Integer
    Dim enums As Array
    Dim node As Node
    Dim node2 As Node

    ' Lists keyed by ComplexityLevel, then by value, both ascending; adoption removes each node
    ' from them once it has a parent.
    Dim nodes As New Collections.Generic.SortedList(Of ULong, Collections.Generic.SortedList(Of ULong, Node))

    mRoot = Nothing
    enums = System.Enum.GetValues(mEnumType)

    For i = 0 To enums.Length - 1
      If enums(i) <> 0 Then
        node = New Node
        node.Value = CULng(enums(i))
        node.Caption = enums(i).ToString
        If nodes.ContainsKey(node.ComplexityLevel) = False Then
          nodes.Add(node.ComplexityLevel, New Collections.Generic.SortedList(Of ULong, Node))
        End If
        ' A repeated value lands at the same level and makes Add throw ArgumentException.
        nodes(node.ComplexityLevel).Add(node.Value, node)
      End If
    Next

    ' A lower node goes to the first cover met, fewest bits then smallest value, so in DDL_EVENTS
    ' DDL_SCHEMA_EVENTS goes under DDL_DATABASE_SECURITY_EVENTS (19 bits), not
    ' DDL_DATABASE_LEVEL_EVENTS (50).
    For i = 1 To nodes.Values.Count - 1
      For Each node In nodes.Values(i).Values
        For m = 0 To i - 1
          n = 0
          While n < nodes.Values(m).Values.Count
            node2 = nodes.Values(m).Values(n)
            If node2.Parent Is Nothing AndAlso (node2.Value And node.Value) = node2.Value Then
              node2.Parent = node
              node.Children.Add(node2)
              ' n stays put after a removal, since the next node moves into slot n.
              nodes.Values(m).RemoveAt(n)
            Else
              n += 1
            End If
          End While
        Next
      Next
    Next

    i = 0
    node2 = Nothing
    ' nParentless ends as the count of parentless members, and node2 ends on the largest value of
    ' the highest level.
    While i < nodes.Values.Count
      If nodes.Values(i).Count = 0 Then
        nodes.RemoveAt(i)
      Else
        nParentless += nodes.Values(i).Count
        node2 = nodes.Values(i).Values(nodes.Values(i).Values.Count - 1)
        i += 1
      End If
    End While

    ' With more than one parentless member the enum has no single root, and no tree is built.
    If nParentless = 1 Then
      mRoot = node2
    Else
      ' An enum with no nonzero member also ends here, with nParentless at 0.
      Throw New ArgumentException(String.Format("The enum {0} has no member that holds all the others.", mEnumType.Name), "enumType")
    End If

  End Sub

  Public Function ParseValue(ByVal value As ULong) As Collections.Generic.List(Of String)

    Dim list As New Collections.Generic.List(Of String)

    ParseValue(mRoot, value, list)

    Return list

  End Function

  Private Sub ParseValue(ByVal rootNode As Node, ByVal value As ULong, ByVal result As Collections.Generic.List(Of String))
    ' A covered node is named and its children skipped; otherwise children are tried in adoption
    ' order. In DDL_EVENTS, 15 gives DDL_TABLE_EVENTS then CREATE_VIEW.
    If (rootNode.Value And value) = rootNode.Value Then
      result.Add(rootNode.Caption)
    Else
      For Each node As Node In rootNode.Children
        ParseValue(node, value, result)
      Next
    End If
  End Sub

  Public Class Node

    Private mParent As Node = Nothing
    Private mChildren As Collections.Generic.List(Of Node) = New Collections.Generic.List(Of Node)
    Private mValue As ULong
    Private mCaption As String
    Private mComplexityLevel As Integer

    Public Property Parent() As EnumTree.Node
      Get
        Return mParent
      End Get
      Set(ByVal value As EnumTree.Node)
        mParent = value
      End Set
    End Property

    Public ReadOnly Property Children() As Collections.Generic.List(Of EnumTree.Node)
      Get
        Return mChildren
      End Get
    End Property

    Public Property Value() As ULong
      Get
        Return mValue
      End Get
      Set(ByVal value As ULong)

        Dim nBit As Integer = 0

        mValue = value
        mComplexityLevel = 0

        ' Counts set bits by testing each power of two up to value, so 7 gives ComplexityLevel 3
        ' and 0 gives 0.
        While Math.Pow(2, nBit) <= value
          If (value And Math.Pow(2, nBit)) = Math.Pow(2, nBit) Then
            mComplexityLevel += 1
          End If
          nBit += 1
        End While

      End Set
    End Property

    Public Property Caption() As String
      Get
        Return mCaption
      End Get
      Set(ByVal value As String)
        mCaption = value
      End Set
    End Property

    Public ReadOnly Property ComplexityLevel() As Integer
      Get
        Return mComplexityLevel
      End Get
    End Property

  End Class

End Class

End Namespace
