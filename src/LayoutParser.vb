' Builds a tree of DiskModel.DiskSection objects from an XML layout by recursive descent.
' ParseNode matches the lowercased element name and reads its attributes into locals that start
' from defaults. It throws when a required value is missing or out of range, then constructs one
' item of the matching type. After that it parses every child element except "plane" and "tp" with
' the same function and appends each result to the new item in document order. A "wire" element
' loads an existing section by file name instead of building one from attributes, and a "reg"
' element reads its "plane" children itself.
Partial Module LayoutParser

    ''' <summary>
    ''' Returns Nothing for "tp", for unrecognised names and for non-legacy "seq", and throws on any
    ''' malformed node. A parent treats a Nothing child as an error, so these cases are only
    ''' accepted at the top level or where the child loop skips them.
    ''' </summary>
    Private Function ParseNode(ByVal node As System.Xml.XmlNode) As DiskModel.DiskSection
        Dim child As System.Xml.XmlNode
        Dim i As Integer
        Dim result As DiskModel.DiskSection = Nothing
        Dim s As String

        ' Logs a fixed marker and then the element name, so the log shows which node was being
        ' read when a later exception is thrown.
        ErrorLogger.Log("dr")
        ErrorLogger.Log(node.Name)

        ' Element names match regardless of case because of ToLower, so "MAP" and "map" take the
        ' same branch.
        Select Case node.Name.ToLower

            ' A "tp" node produces no item. The child loop below skips "tp" children, so they
            ' never reach the check that throws on Nothing.
            Case "tp"
                Return Nothing

            ' A "serve" node carries no attributes of its own and gets an empty TextItem. All of
            ' its content comes from its parsed children.
            Case "serve"
                result = New TextItem("")

            ' Attribute values are strings assigned to Long, so they are converted implicitly. A
            ' non-numeric "cg" or "data" raises a conversion exception rather than reaching the
            ' checks below.
            Case "map"
                Dim sectionId As Long = 0L
                Dim dataId As Long = 0L
                Dim states As String = String.Empty
                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "data" Then dataId = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "states" Then states = node.Attributes(i).Value.Trim
                Next

                ' Zero stands for both a missing attribute and an explicit 0, so both are
                ' rejected.
                If sectionId = 0L Then Throw New Exception("")
                If dataId = 0L Then Throw New Exception("")
                If states = String.Empty Then Throw New Exception("")
                ' ChildNodes counts every child node, not only elements.
                If node.ChildNodes.Count < 2 Then Throw New Exception("")

                Dim segments As New List(Of SegmentedItem.Segment)
                ' "states" is a comma-separated list, and each entry is trimmed before
                ' Segment.Parse. For example "a, b" gives two segments parsed from "a" and "b",
                ' kept in list order.
                Dim parts() As String = Split(states, ",")
                For i = 0 To parts.Length - 1
                    parts(i) = parts(i).Trim
                    segments.Add(SegmentedItem.Segment.Parse(parts(i)))
                Next

                result = New SegmentedItem(sectionId, dataId, segments, "")

            ' An "unmap" element only needs a nonzero "cg" and at least two child nodes; any other
            ' attributes are ignored.
            Case "unmap"
                Dim sectionId As Long = 0L
                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                Next

                If sectionId = 0L Then Throw New Exception("")
                If node.ChildNodes.Count < 2 Then Throw New Exception("")

                result = New ReservedItem(sectionId, "")

            ' Non-legacy "seq" returns Nothing, so under a parent it ends the parse with an
            ' exception.
            Case "seq"
                If Not IsLegacyFormat(node) Then Return Nothing
                Dim sectionId As Long = 0L
                Dim stateIndex As Long = 0L
                ' Mode keywords other than "async" or "sync" leave the value unchanged, so an
                ' unknown mode silently stays Async.
                Dim mode As ExecutionMode = ExecutionMode.Async
                Dim blockIndex As Long = 0L
                Dim firstBlock As Long = 1
                Dim lastBlock As Long = -1
                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "mode" Then
                        If node.Attributes(i).Value.ToLower.Trim = "async" Then mode = ExecutionMode.Async
                        If node.Attributes(i).Value.ToLower.Trim = "sync" Then mode = ExecutionMode.Sync
                    End If
                    If node.Attributes(i).Name.ToLower = "state" Then stateIndex = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "block" Then blockIndex = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "sta" Then firstBlock = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "sto" Then lastBlock = node.Attributes(i).Value
                Next
                If sectionId = 0L Then Throw New Exception("")
                If node.ChildNodes.Count < 3 And node.Name.ToLower = "seq" Then Throw New Exception("stx: cg")
                ' "state" and "block" are positions among this node's own child nodes and must lie
                ' in the range 0 to ChildNodes.Count-1. With three children, for example, state=3
                ' throws.
                If stateIndex < 0 Then Throw New Exception("stx: state")
                If stateIndex >= node.ChildNodes.Count Then Throw New Exception("stx: state")
                If blockIndex < 0 Then Throw New Exception("stx: state")
                If blockIndex >= node.ChildNodes.Count Then Throw New Exception("stx: state")
                ' A missing "sto", or any negative one, collapses the range to a single block. For
                ' example sta=4 with no sto gives 4..4, and with no attributes at all the range is
                ' 1..1.
                If lastBlock < 0 Then lastBlock = firstBlock
                result = New GridCell(sectionId, stateIndex, blockIndex, mode, firstBlock, lastBlock, "")

            ' The two dialects of "bx" both produce a ColumnItem. The non-legacy form names every
            ' option explicitly, while the legacy form derives several options from child indices.
            Case "bx"
                ' In each keyword attribute below, a value that matches none of the listed words
                ' keeps the default set just above.
                If Not IsLegacyFormat(node) Then
                    Dim sectionId As Long = 0L
                    Dim mode As ExecutionMode = ExecutionMode.Async
                    Dim faceSide As Side = Side.Left
                    Dim splitting As SplitMode = SplitMode.NoSplit
                    Dim order As PairOrder = PairOrder.PQ
                    Dim fetch As FetchMode = FetchMode.Normal
                    Dim firstBlock As Long = 1
                    Dim lastBlock As Long = -1
                    Dim role As Alignment = Alignment.Ptop
                    Dim width As WidthMode = WidthMode.Normal
                    For i = 0 To node.Attributes.Count - 1
                        If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "mode" Then
                            If node.Attributes(i).Value.ToLower.Trim = "async" Then mode = ExecutionMode.Async
                            If node.Attributes(i).Value.ToLower.Trim = "sync" Then mode = ExecutionMode.Sync
                        End If
                        If node.Attributes(i).Name.ToLower = "face" Then
                            If node.Attributes(i).Value.ToLower.Trim = "up" Then faceSide = Side.Left
                            If node.Attributes(i).Value.ToLower.Trim = "dn" Then faceSide = Side.Right
                        End If
                        If node.Attributes(i).Name.ToLower = "split" Then
                            If node.Attributes(i).Value.ToLower.Trim = "nosplit" Then splitting = SplitMode.NoSplit
                            If node.Attributes(i).Value.ToLower.Trim = "split" Then splitting = SplitMode.Split
                        End If
                        If node.Attributes(i).Name.ToLower = "sub" Then
                            If node.Attributes(i).Value.ToLower.Trim = "pq" Then order = PairOrder.PQ
                            If node.Attributes(i).Value.ToLower.Trim = "qp" Then order = PairOrder.QP
                            If node.Attributes(i).Value.ToLower.Trim = "xx" Then order = PairOrder.XX
                        End If
                        If node.Attributes(i).Name.ToLower = "decision" Then
                            If node.Attributes(i).Value.ToLower.Trim = "normal" Then fetch = FetchMode.Normal
                            If node.Attributes(i).Value.ToLower.Trim = "promise" Then fetch = FetchMode.Promise
                        End If
                        If node.Attributes(i).Name.ToLower = "role" Then
                            If node.Attributes(i).Value.ToLower.Trim = "ptop" Then role = Alignment.Ptop
                            If node.Attributes(i).Value.ToLower.Trim = "pbottom" Then role = Alignment.Pbottom
                        End If
                        If node.Attributes(i).Name.ToLower = "write" Then
                            If node.Attributes(i).Value.ToLower.Trim = "wide" Then width = WidthMode.Wide
                            If node.Attributes(i).Value.ToLower.Trim = "normal" Then width = WidthMode.Normal
                        End If
                        ' In this dialect "block" and "state" give the first and last block of the
                        ' range; they are not child indices as in the legacy form. For example
                        ' block=2 state=5 gives the range 2..5.
                        If node.Attributes(i).Name.ToLower = "block" Then
                            firstBlock = node.Attributes(i).Value
                        End If
                        If node.Attributes(i).Name.ToLower = "state" Then
                            lastBlock = node.Attributes(i).Value
                        End If
                    Next

                    If sectionId = 0L Then Throw New Exception("stx: cg")
                    ' Four child nodes are required whatever the attributes say.
                    If node.ChildNodes.Count < 4 Then Throw New Exception("stx: children count")
                    If lastBlock < 0 Then lastBlock = firstBlock
                    result = New ColumnItem(sectionId, faceSide, width, mode, splitting, role, order, fetch, firstBlock, lastBlock, "")
                Else
                    ' The legacy form reads "state" and "block" as child positions plus
                    ' "sta"/"sto" as the block range. Split mode, pair order and fetch mode are
                    ' fixed to Split, PQ and Normal.
                    Dim sectionId As Long = 0L
                    Dim stateIndex As Long = 0L
                    Dim blockIndex As Long = 0L
                    Dim firstBlock As Long = 1
                    Dim lastBlock As Long = -1
                    Dim wide As Boolean = False
                    Dim mode As ExecutionMode = ExecutionMode.Async
                    Dim role As Alignment = Alignment.Ptop
                    For i = 0 To node.Attributes.Count - 1
                        If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "mode" Then
                            If node.Attributes(i).Value.ToLower.Trim = "async" Then mode = ExecutionMode.Async
                            If node.Attributes(i).Value.ToLower.Trim = "sync" Then mode = ExecutionMode.Sync
                        End If
                        If node.Attributes(i).Name.ToLower = "state" Then stateIndex = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "block" Then blockIndex = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "sta" Then firstBlock = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "sto" Then lastBlock = node.Attributes(i).Value
                        If node.Attributes(i).Name.ToLower = "write" Then
                            ' This comparison is exact and case-sensitive, so only the value
                            ' "wide" sets the flag, unlike the other keyword checks.
                            wide = (node.Attributes(i).Value = "wide")
                        End If
                        ' Any "batch" value other than "smart" (in any case) selects Pbottom.
                        ' Without a "batch" attribute the role stays Ptop.
                        If node.Attributes(i).Name.ToLower = "batch" AndAlso node.Attributes(i).Value.ToLower <> "smart" Then
                            role = Alignment.Pbottom
                        End If
                    Next

                    If sectionId = 0L Then Throw New Exception("stx: cg")
                    If stateIndex < 0 Then Throw New Exception("stx: state")
                    If stateIndex >= node.ChildNodes.Count Then Throw New Exception("stx: state")
                    If blockIndex < 0 Then Throw New Exception("stx: state")
                    If blockIndex >= node.ChildNodes.Count Then Throw New Exception("stx: state")
                    If lastBlock < 0 Then lastBlock = firstBlock
                    ' The child count is checked only after the index checks, so a node with too
                    ' few children may fail with an index error message first.
                    If node.ChildNodes.Count < 4 Then Throw New Exception("stx: children count")
                    Dim faceSide As Side = Side.Left
                    ' The side comes from the index pair. state=0 with block=1 gives Right, and
                    ' every other pair, such as state=1 with block=0, gives Left.
                    If stateIndex = 0L And blockIndex = 1L Then faceSide = Side.Right
                    Dim width As WidthMode = WidthMode.Normal
                    If wide Then width = WidthMode.Wide
                    result = New ColumnItem(sectionId, faceSide, width, mode, SplitMode.Split, role, PairOrder.PQ, FetchMode.Normal, firstBlock, lastBlock, "")
                End If

            ' A "ref" element needs a placement mode. Any value other than "near" or "promise"
            ' leaves it Undefined, which is rejected below.
            Case "ref"
                Dim sectionId As Long = 0L
                Dim place As Placement = Placement.Undefined
                Dim block As Long = 0
                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower = "cg" Then sectionId = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "block" Then block = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "mode" Then
                        s = node.Attributes(i).Value.ToLower
                        Select Case s
                            Case "near"
                                place = Placement.Near
                            Case "promise"
                                place = Placement.Promise
                        End Select
                    End If
                Next

                If sectionId = 0L Then Throw New Exception("")
                If node.ChildNodes.Count < 3 Then Throw New Exception("")
                If place = Placement.Undefined Then Throw New Exception("")
                ' A promise placement must name a nonzero block, while a near placement may leave
                ' block at 0.
                If place = Placement.Promise And block = 0 Then Throw New Exception("")

                result = New PlacedItem(sectionId, place, block)

            ' A "wire" element points to a section stored in another file. The optional attributes
            ' check or override what that file supplies.
            Case "wire"
                Dim fileName As String = String.Empty
                Dim byteSize As Long = 0L
                Dim blocks As Long = 0L
                Dim worldWideName As Long = 0L
                Dim tag As String = String.Empty
                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower = "filename" Then fileName = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "bytesize" Then byteSize = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "blocks" Then blocks = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "worldwidename" Then worldWideName = node.Attributes(i).Value
                    If node.Attributes(i).Name.ToLower = "tag" Then
                        ' Double quotes are removed before trimming, so a value like ""abc""
                        ' compares as abc against the section's definition id.
                        tag = node.Attributes(i).Value.Replace("""", String.Empty).Trim
                    End If
                Next

                Dim section As DiskModel.DiskSection = LoadSection(fileName)
                ' A load failure is reported with the file name and then ends the whole parse with
                ' an exception.
                If section Is Nothing Then
                    Reporter.Report("12919", fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Throw New Exception("" & fileName)
                End If
                ' An empty tag skips the definition-id check, and a mismatch is both reported and
                ' logged before throwing.
                If tag <> String.Empty AndAlso section.GetDefinitionId() <> tag Then
                    Reporter.Report("21657", section.Name, fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ErrorLogger.Log("21657", section.Name, fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Throw New Exception("invalid objects definition id (from tag) file: " & fileName)
                End If
                ' When no nonzero "worldwidename" is given, the loaded section's own world-wide
                ' name is used.
                If worldWideName = 0L Then worldWideName = section.GetWorldWideName()
                ' With blocks 0 the loaded section is wrapped in an ItemReference, so children are
                ' added to the reference. Otherwise the section itself becomes the result and its
                ' Blocks is overwritten. The IsNot test compares references, so only the shared
                ' EmptySection object is returned directly when blocks is 0.
                If blocks = 0L AndAlso section IsNot DiskModel.EmptySection Then
                    result = New ItemReference(byteSize, worldWideName, section, String.Empty, String.Empty)
                Else
                    result = section
                    section.Blocks = blocks
                End If

            Case "reg"
                Dim driveCount As Integer = -1
                Dim level As StubModule.RaidLevel = StubModule.RaidLevel.Unknown

                For i = 0 To node.Attributes.Count - 1
                    If node.Attributes(i).Name.ToLower() = "tr" Then
                        driveCount = node.Attributes(i).Value
                    End If
                    If node.Attributes(i).Name.ToLower() = "tp" Then
                        s = node.Attributes(i).Value.ToLower
                        Select Case s
                            Case "simply"
                                level = StubModule.RaidLevel.Simple
                            Case "mirror"
                                level = StubModule.RaidLevel.Mirror
                            Case "mirror3"
                                level = StubModule.RaidLevel.Mirror3
                            Case "parity"
                                level = StubModule.RaidLevel.Parity
                            Case "doublep"
                                level = StubModule.RaidLevel.DoubleParity2
                            Case "doublep3"
                                level = StubModule.RaidLevel.DoubleParity3
                        End Select
                    End If
                Next

                ' At least one drive and a recognised "tp" level are required; unknown level
                ' keywords leave Unknown and fail here.
                If driveCount < 1 Or level = StubModule.RaidLevel.Unknown Then Throw New Exception("") 'nie ustaiwono tpconst

                Dim memberNames As String
                Dim names() As String
                Dim planeId As String
                Dim memberIndex As Integer
                Dim d As Integer

                result = New ParityGroup(driveCount, level, "")

                ' The "plane" children are read here rather than recursively, which is why the
                ' later child loop skips them. Each plane fills one row of member slots in the
                ' group.
                For Each child In node.ChildNodes
                    If child.Name.ToLower() = "plane" Then
                        planeId = String.Empty
                        memberNames = String.Empty
                        ' Root defaults to 1 when a plane has no "root" attribute.
                        Dim root As Long = 1

                        For i = 0 To child.Attributes.Count - 1
                            Select Case child.Attributes(i).Name.ToLower
                                Case "oid"
                                    planeId = child.Attributes(i).Value
                                Case "names"
                                    memberNames = child.Attributes(i).Value
                                Case "root"
                                    root = child.Attributes(i).Value
                            End Select
                        Next

                        names = Split(memberNames, ",")

                        ' A plane must list exactly one name per drive. For example "1,2,x" is
                        ' valid only when "tr" is 3.
                        If names.Length <> driveCount Then Throw New Exception("")

                        For d = 0 To driveCount - 1
                            memberIndex = 0
                            ' "x" (in any case) marks an empty slot with -1. Any other name gets
                            ' "-1" prefixed as text before conversion, so "5" becomes -15 and "12"
                            ' becomes -112.
                            If names(d).ToLower = "x" Then
                                memberIndex = -1
                            Else
                                memberIndex = "-1" & names(d)
                            End If
                            ' The plane id is prefixed the same way, so "7" becomes -17, and an
                            ' empty "oid" turns into just "-1", which is -1. The slot position is
                            ' d, from 0 to driveCount-1.
                            CType(result, ParityGroup).SetMember(CLng("-1" & planeId), d, memberIndex, CInt(root))
                        Next
                    End If
                Next

            Case Else
                Return Nothing

        End Select

        If result Is Nothing Then Return Nothing
        If node.ChildNodes Is Nothing Then
            Return result
        Else
            Dim item As DiskModel.DiskSection

            ' Every child except "plane" and "tp" must parse to an item. An unrecognised element,
            ' a non-legacy "seq" or a non-element child node returns Nothing here and aborts the
            ' parse.
            For Each child In node.ChildNodes
                If child.Name.ToLower <> "plane" AndAlso child.Name.ToLower <> "tp" Then
                    item = ParseNode(child)
                    If item Is Nothing Then Throw New Exception("")

                    ' Children are appended in document order through the ItemContainer view of
                    ' the result. This covers every branch above, including a section loaded by
                    ' "wire".
                    CType(result, ItemContainer).AddItem(item)
                End If
            Next

            Return result
        End If
    End Function

End Module
