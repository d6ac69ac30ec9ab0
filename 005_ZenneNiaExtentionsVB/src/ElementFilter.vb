' Decides whether element records satisfy field-by-field filters, builds such filters from an
' element's own values, and grows a Windows Forms tree that groups elements by a chain of fields.
' FormFilterList turns an ordered list of field names into a linked chain of GroupingNodeInfo
' levels. FormFilterTree walks every catalog element down that chain, reusing or creating one
' child node per distinct value at each level, and tags each node with an ElementFilterInfo
' holding the values on its path, optionally merged with base filters through ExtendFilters.
' MatchElement can then test elements against such tags. Missing values are written and compared
' as the "<Empty>" marker, so a node built from elements with no value matches exactly those
' elements.
Imports TelveTor.ElementExtentions

Friend Class ElementFilter
    ''' <summary>
    ''' Marker written into filters and node names in place of a Nothing or empty value.
    ''' CompareValueWithFilter maps both sides the same way, so a stored marker matches elements
    ''' whose field is Nothing or "".
    ''' </summary>
    Public Const emptyDataString As String = "<Empty>"

    Private Shared Function CompareValueWithFilter(ByVal value As String, ByVal filter As String) As Boolean
        ' A filter that is Nothing or empty puts no constraint on the field. Otherwise a Nothing
        ' or empty value is compared as emptyDataString, so a filter of "<Empty>" matches
        ' elements that have no value.
        If (String.IsNullOrEmpty(filter) OrElse NullToEmptyDataString(value) = NullToEmptyDataString(filter)) = False Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' AND of every set field of one filter against one element. Fields whose filter value is
    ''' Nothing or empty are skipped by CompareValueWithFilter, so a fresh ElementFilterInfo with
    ''' only string fields set constrains only those fields.
    ''' </summary>
    Public Shared Function MatchElement(ByVal elementInfo As ElementInfo, ByVal filter As ElementFilterInfo) As Boolean
        ' Never reassigned: every failing check returns False directly, so reaching the end means
        ' all checks passed.
        Dim ok As Boolean = True

        Try
            ' A non-empty Id overrides every other field. The result depends only on the string
            ' form of the element's Id, even if Category or Level in the same filter disagree.
            If Not String.IsNullOrEmpty(filter.Id) Then
                If elementInfo.Id.ToString() <> filter.Id Then
                    Return False
                End If
                Return True
            End If

            ' Int32.MinValue marks an unset integer field, so such a field adds no constraint. Any
            ' other value must equal the element's value exactly.
            If filter.CategoryId <> Int32.MinValue AndAlso elementInfo.CategoryID <> filter.CategoryId Then
                Return False
            End If

            If filter.HostCategoryId <> Int32.MinValue AndAlso elementInfo.HostCategoryId <> filter.HostCategoryId Then
                Return False
            End If

            ' The string fields are checked in a fixed order, and the first mismatch ends the
            ' method. The order changes no result, only how many comparisons run.
            If (CompareValueWithFilter(elementInfo.Document, filter.Document) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Category, filter.Category) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Department, filter.Department) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Family, filter.Family) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SpaceName, filter.SpaceName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SpaceNumber, filter.SpaceNumber) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Type, filter.Type) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Level, filter.Level) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Phase, filter.Phase) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.RoomName, filter.RoomName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.RoomNumber, filter.RoomNumber) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.ZoneName, filter.ZoneName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Functionality, filter.Functionality) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostFamily, filter.HostFamily) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostType, filter.HostType) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Mark, filter.Mark) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SystemType, filter.SystemType) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SystemName, filter.SystemName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.LevelSection, filter.LevelSection) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostID, filter.HostID) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostMark, filter.HostMark) = False) Then
                Return False
            End If

        Catch
            ' Any exception counts as no match instead of propagating, for example a Nothing
            ' filter or element dereferenced above.
            Return False
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' OR across a set of filters: the element matches if at least one filter matches it, and the
    ''' loop stops at the first hit.
    ''' </summary>
    Public Shared Function MatchElement(ByVal elementInfo As ElementInfo, ByVal filters As IEnumerable(Of ElementFilterInfo)) As Boolean
        ' Starts False, so an empty but non-Nothing collection matches no element. Only a Nothing
        ' collection matches everything.
        Dim ok As Boolean = False
        ' if filters is null, means filters were not set and in this case return true for all elements
        If filters IsNot Nothing Then
            For Each f As ElementFilterInfo In filters
                If MatchElement(elementInfo, f) Then
                    ok = True
                    Exit For
                End If
            Next f
        Else
            ok = True
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Builds a filter that pins only the named fields to this element's current values. Names not
    ''' listed in the Select Case are ignored, and a repeated name rewrites the same value. An empty
    ''' value is stored as the marker rather than left empty, because an empty filter field would
    ''' mean "no constraint" to CompareValueWithFilter.
    ''' </summary>
    Public Shared Function GetElementFilterFromElementInfo(ByVal element As ElementInfo, ByVal filterFields As IEnumerable(Of String)) As ElementFilterInfo
        Dim filter As New ElementFilterInfo()
        Dim name As String
        ' For Each over a Nothing filterFields throws NullReferenceException, so callers must pass
        ' a collection, even an empty one. An empty collection returns a filter with no string
        ' field set.
        For Each f As String In filterFields
            Select Case f
                Case "Document"
                    If Not String.IsNullOrEmpty(element.Document) Then
                        name = element.Document
                    Else
                        name = emptyDataString
                    End If
                    ' Example: with fields {"Document"} and element.Document = "", filter.Document
                    ' becomes "<Empty>". MatchElement then accepts only elements whose Document is
                    ' also Nothing or "".
                    filter.Document = name

                Case "Phase"
                    If Not String.IsNullOrEmpty(element.Phase) Then
                        name = element.Phase
                    Else
                        name = emptyDataString
                    End If
                    filter.Phase = name

                Case "Level"
                    If Not String.IsNullOrEmpty(element.Level) Then
                        name = element.Level
                    Else
                        name = emptyDataString
                    End If
                    filter.Level = name

                Case "Department"
                    If Not String.IsNullOrEmpty(element.Department) Then
                        name = element.Department
                    Else
                        name = emptyDataString
                    End If
                    filter.Department = name

                Case "RoomName"
                    If Not String.IsNullOrEmpty(element.RoomName) Then
                        name = element.RoomName
                    Else
                        name = emptyDataString
                    End If
                    filter.RoomName = name

                Case "Category"
                    If Not String.IsNullOrEmpty(element.Category) Then
                        name = element.Category
                    Else
                        name = emptyDataString
                    End If
                    filter.Category = name

                Case "Family"
                    If Not String.IsNullOrEmpty(element.Family) Then
                        name = element.Family
                    Else
                        name = emptyDataString
                    End If
                    filter.Family = name

                Case "Type"
                    If Not String.IsNullOrEmpty(element.Type) Then
                        name = element.Type
                    Else
                        name = emptyDataString
                    End If
                    filter.Type = name

                Case "SpaceName"
                    If Not String.IsNullOrEmpty(element.SpaceName) Then
                        name = element.SpaceName
                    Else
                        name = emptyDataString
                    End If
                    filter.SpaceName = name

                Case "SpaceNumber"
                    If Not String.IsNullOrEmpty(element.SpaceNumber) Then
                        name = element.SpaceNumber
                    Else
                        name = emptyDataString
                    End If
                    filter.SpaceNumber = name

                Case "RoomNumber"
                    If Not String.IsNullOrEmpty(element.RoomNumber) Then
                        name = element.RoomNumber
                    Else
                        name = emptyDataString
                    End If
                    filter.RoomNumber = name

                Case "ZoneName"
                    If Not String.IsNullOrEmpty(element.ZoneName) Then
                        name = element.ZoneName
                    Else
                        name = emptyDataString
                    End If
                    filter.ZoneName = name

                Case "Functionality"
                    If Not String.IsNullOrEmpty(element.Functionality) Then
                        name = element.Functionality
                    Else
                        name = emptyDataString
                    End If
                    filter.Functionality = name

                Case "HostFamily"
                    If Not String.IsNullOrEmpty(element.HostFamily) Then
                        name = element.HostFamily
                    Else
                        name = emptyDataString
                    End If
                    filter.HostFamily = name

                Case "HostType"
                    If Not String.IsNullOrEmpty(element.HostType) Then
                        name = element.HostType
                    Else
                        name = emptyDataString
                    End If
                    filter.HostType = name

                Case "Mark"
                    If Not String.IsNullOrEmpty(element.Mark) Then
                        name = element.Mark
                    Else
                        name = emptyDataString
                    End If
                    filter.Mark = name

                Case "SystemType"
                    If Not String.IsNullOrEmpty(element.SystemType) Then
                        name = element.SystemType
                    Else
                        name = emptyDataString
                    End If
                    filter.SystemType = name

                Case "SystemName"
                    If Not String.IsNullOrEmpty(element.SystemName) Then
                        name = element.SystemName
                    Else
                        name = emptyDataString
                    End If
                    filter.SystemName = name

                Case "LevelSection"
                    If Not String.IsNullOrEmpty(element.LevelSection) Then
                        name = element.LevelSection
                    Else
                        name = emptyDataString
                    End If
                    filter.LevelSection = name

                Case "HostID"
                    If Not String.IsNullOrEmpty(element.HostID) Then
                        name = element.HostID
                    Else
                        name = emptyDataString
                    End If
                    filter.HostID = name

                Case "HostMark"
                    If Not String.IsNullOrEmpty(element.HostMark) Then
                        name = element.HostMark
                    Else
                        name = emptyDataString
                    End If
                    filter.HostMark = name

                Case "Id"
                    ' Id is not mapped to the marker. Because a non-empty Id short-circuits
                    ' MatchElement, a filter built with "Id" matches only by Id, whatever other
                    ' fields it holds.
                    name = CStr(element.Id)
                    filter.Id = name

            End Select
        Next

        Return filter
    End Function

    ''' <summary>
    ''' Nothing and an empty string are both replaced with emptyDataString.
    ''' </summary>
    Private Shared Function NullToEmptyDataString(ByVal input As String) As String
        ' Both Nothing and "" collapse to the same marker, so CompareValueWithFilter treats them
        ' as equal.
        If String.IsNullOrEmpty(input) Then
            Return emptyDataString
        End If
        Return input
    End Function

#Region "Form filter tree"
    ''' <summary>
    ''' Strict form of the three-argument overload: a new filter that disagrees with a current
    ''' filter on a shared field yields no combination with it.
    ''' </summary>
    Public Shared Function ExtendFilters(ByVal newFilters As IEnumerable(Of ElementFilterInfo), ByVal currentFilters As IEnumerable(Of ElementFilterInfo)) As IEnumerable(Of ElementFilterInfo)
        Dim fillMissingValuesFromCurrent As Boolean = False
        Return ElementFilter.ExtendFilters(newFilters, currentFilters, fillMissingValuesFromCurrent)
    End Function

    ''' <summary>
    ''' Combines every new filter with every current filter (cross product). Each pair produces one
    ''' result holding the union of the fields set in either side. Pairs that conflict on a field
    ''' both sides set are dropped unless fillMissingValuesFromCurrent is True, in which case the
    ''' current filter's value wins.
    ''' </summary>
    Public Shared Function ExtendFilters(ByVal newFilters As IEnumerable(Of ElementFilterInfo), ByVal currentFilters As IEnumerable(Of ElementFilterInfo), ByVal fillMissingValuesFromCurrent As Boolean) As IEnumerable(Of ElementFilterInfo)
        Dim resultFilters As New List(Of ElementFilterInfo)()

        ' With no current filters there is nothing to combine, so the new filters come back
        ' unchanged, apart from the Distinct at the end.
        If currentFilters Is Nothing OrElse currentFilters.Count() = 0 Then
            resultFilters = New List(Of ElementFilterInfo)(newFilters)
        Else
            ' One reflection lookup shared by all GetFilterLevels calls. Properties are then read
            ' and written by name through this array.
            Dim properties = GetType(ElementFilterInfo).GetProperties()
            ' allLevels holds the names of fields set in at least one current filter. The query is
            ' lazy LINQ, so each Contains call below re-runs the reflection reads over
            ' currentFilters.
            Dim allLevels As IEnumerable(Of String) = currentFilters.Select(Function(f) ElementFilter.GetFilterLevels(f, properties)) _
                .SelectMany(Function(e) e).Distinct()

            For Each filter As ElementFilterInfo In newFilters
                Dim filterLevel As IEnumerable(Of String) = ElementFilter.GetFilterLevels(filter, properties)
                ' Fields set in the new filter come first, followed by fields set only in current
                ' filters. These are the only fields copied into a result. Any other field keeps
                ' the value a new ElementFilterInfo starts with.
                Dim allFilterLevels As IEnumerable(Of String) = filterLevel.Union(allLevels)

                ' Example: current {Level="L1"} and {Level="L2"}, new {Level="L1", Phase="P"}. The
                ' first pair gives {Level="L1", Phase="P"}. The second pair conflicts on Level and
                ' is dropped when the fill flag is False, so one filter results.
                For Each cFilter As ElementFilterInfo In currentFilters
                    Dim resultFilter As New ElementFilterInfo()
                    Dim addFilter As Boolean = True
                    For Each level As String In allFilterLevels
                        ' Single needs exactly one public property with this name. Level names
                        ' come from the same property list, so the lookup finds the property they
                        ' were read from.
                        Dim prop = properties.Single(Function(p) p.Name = level)
                        Dim v As Object
                        ' A field set by any current filter is taken from this particular current
                        ' filter. If this one leaves it unset, the result gets its unset value,
                        ' even when the new filter sets it.
                        If allLevels.Contains(level) Then
                            v = prop.GetValue(cFilter, Nothing)
                            ' A conflict exists only when both this new filter and the current
                            ' side use the field and the two values differ.
                            If filterLevel.Contains(level) AndAlso v <> prop.GetValue(filter, Nothing) Then
                                ' Dropping the pair stops building this result at once. The partly
                                ' filled resultFilter is discarded because addFilter is False.
                                If Not fillMissingValuesFromCurrent Then
                                    addFilter = False
                                    Exit For
                                End If
                            End If
                        Else
                            ' A field known only to the new filter is copied from it unchanged.
                            v = prop.GetValue(filter, Nothing)
                        End If

                        ' Also runs after a tolerated conflict, so with the fill flag set the
                        ' current filter's value overrides the new one.
                        prop.SetValue(resultFilter, v, Nothing)
                    Next level

                    If addFilter Then
                        resultFilters.Add(resultFilter)
                    End If
                Next cFilter

            Next filter
        End If

        ' Duplicate combinations, for example from several current filters giving the same union,
        ' are removed by ElementFilterInfo's default equality comparer.
        Return resultFilters.Distinct()
    End Function

    ''' <summary>
    ''' Lists the names of properties that count as set on f. ByRef lets a Nothing properties
    ''' argument be filled from f's runtime type and handed back to the caller.
    ''' </summary>
    Private Shared Function GetFilterLevels(ByVal f As ElementFilterInfo, ByRef properties As IEnumerable(Of System.Reflection.PropertyInfo)) As IEnumerable(Of String)
        If properties Is Nothing Then
            properties = f.GetType().GetProperties()
        End If

        ' A property counts as set when its value is not Nothing and, for an Integer, when it is
        ' above the Int32.MinValue "unset" marker. An empty string is not Nothing, so it counts as
        ' set here even though CompareValueWithFilter treats it as no constraint.
        Dim filterLevel = properties.Where(Function(p) p.GetValue(f, Nothing) IsNot Nothing AndAlso (TypeOf p.GetValue(f, Nothing) IsNot Integer OrElse _
                            CInt(p.GetValue(f, Nothing)) > Int32.MinValue)) _
                            .Select(Function(p) p.Name)

        Return filterLevel
    End Function

    ''' <summary>
    ''' Same test as the ElementInfo overload, adapted to ElementInfoCS. It has no CategoryId,
    ''' HostCategoryId or LevelSection checks and adds BID_Keynote and BID_Phase. These are the
    ''' fields FormFilterTree can place into node tags.
    ''' </summary>
    Public Shared Function MatchElement(ByVal elementInfo As ElementInfoCS, ByVal filter As ElementFilterInfo) As Boolean
        Dim ok As Boolean = True

        Try
            ' As in the other overload, a non-empty Id settles the result on its own.
            If Not String.IsNullOrEmpty(filter.Id) Then
                If elementInfo.Id.ToString() <> filter.Id Then
                    Return False
                End If
                Return True
            End If

            If (CompareValueWithFilter(elementInfo.Document, filter.Document) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Category, filter.Category) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Department, filter.Department) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Family, filter.Family) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SpaceName, filter.SpaceName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SpaceNumber, filter.SpaceNumber) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Type, filter.Type) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Level, filter.Level) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Phase, filter.Phase) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.RoomName, filter.RoomName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.RoomNumber, filter.RoomNumber) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.ZoneName, filter.ZoneName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Functionality, filter.Functionality) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostFamily, filter.HostFamily) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostType, filter.HostType) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.Mark, filter.Mark) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SystemType, filter.SystemType) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.SystemName, filter.SystemName) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostID, filter.HostID) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.HostMark, filter.HostMark) = False) Then
                Return False
            End If

            ' Tree levels of "BID_Keynote" and "BID_Phase" set these fields, so tags built by
            ' FormFilterTree can be tested here.
            If (CompareValueWithFilter(elementInfo.BID_Keynote, filter.BID_Keynote) = False) Then
                Return False
            End If

            If (CompareValueWithFilter(elementInfo.BID_Phase, filter.BID_Phase) = False) Then
                Return False
            End If

        Catch
            ' Exceptions become a non-match here too.
            Return False
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' Rebuilds the tree under rootNode from scratch. Each catalog element is threaded down the
    ''' level chain that starts at filterNode, so elements with equal values share nodes.
    ''' </summary>
    Public Shared Sub FormFilterTree(ByVal rootNode As System.Windows.Forms.TreeNode, ByVal filterNode As ElementsFilter.GroupingNodeInfo, ByVal catalog As IEnumerable(Of ElementInfoCS), ByVal baseFilters As HashSet(Of ElementFilterInfo))

        ' Clearing first keeps nodes from an earlier build from mixing with the new ones. The
        ' root's own Tag is left as is and seeds the filter of every first-level node.
        rootNode.Nodes.Clear()

        ' With no levels the root is left empty, even for a non-empty catalog.
        If filterNode IsNot Nothing Then
            For Each element As ElementInfoCS In catalog
                FormFilterTree(element, filterNode, rootNode, baseFilters)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Create list of filter infos from list of filter strings 
    ''' </summary>
    ''' <param name="filterStrings">Filter strings</param>
    ''' <returns>Return first info from list</returns>
    Public Shared Function FormFilterList(ByVal filterStrings As IEnumerable(Of String)) As ElementsFilter.GroupingNodeInfo

        ' Stays Nothing when filterStrings is empty, so FormFilterTree then builds no nodes.
        Dim firstInfo As ElementsFilter.GroupingNodeInfo = Nothing
        Dim filterInfo As ElementsFilter.GroupingNodeInfo = Nothing

        For Each filterString As String In filterStrings
            If firstInfo Is Nothing Then
                firstInfo = New ElementsFilter.GroupingNodeInfo() With {.filterTypeString = filterString}
                filterInfo = firstInfo
            Else
                ' Appends each following field name as the next level of the previous one.
                ' Example: {"Level", "RoomName"} gives Level -> RoomName, with RoomName's
                ' NextLevelInfo left Nothing to end the chain.
                filterInfo.NextLevelInfo = New ElementsFilter.GroupingNodeInfo() With {.filterTypeString = filterString}
                filterInfo = filterInfo.NextLevelInfo
            End If
        Next filterString

        ' The head of the chain. Following NextLevelInfo from it visits the field names in input
        ' order.
        Return firstInfo
    End Function

    ''' <summary>
    ''' Places one element under treeNode at nodeInfo's level, then recurses into the chosen child
    ''' for the next level. Each node's Tag is the parent's filter plus this level's value, so a
    ''' leaf's Tag pins every field on its path.
    ''' </summary>
    Public Shared Sub FormFilterTree(ByVal elementInfo As ElementInfoCS, ByVal nodeInfo As ElementsFilter.GroupingNodeInfo, ByRef treeNode As System.Windows.Forms.TreeNode, ByVal baseFilters As IEnumerable(Of ElementFilterInfo))

        Dim filter As ElementFilterInfo
        ' A node without a Tag, normally the root, starts from an empty filter, so first-level
        ' tags carry only their own field.
        If treeNode.Tag Is Nothing Then
            filter = New ElementFilterInfo()
        Else
            filter = DirectCast(treeNode.Tag, ElementFilterInfo)
        End If


        Dim nodeName As String
        Dim nameFilterDictionary = New Dictionary(Of String, ElementFilterInfo)()

        nodeName = Nothing
        ' This level's value is written to what Clone returns rather than to the parent's Tag
        ' object directly.
        Dim currentFilter As ElementFilterInfo = filter.Clone()

        ' filterTypeString must be one of these cases. Any other string, "LevelSection" included,
        ' leaves nodeName Nothing, and the dictionary call below then throws
        ' ArgumentNullException.
        Select Case nodeInfo.filterTypeString
            Case "Document"
                If Not String.IsNullOrEmpty(elementInfo.Document) Then
                    nodeName = elementInfo.Document
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Document = nodeName

            Case "Phase"
                If Not String.IsNullOrEmpty(elementInfo.Phase) Then
                    nodeName = elementInfo.Phase
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Phase = nodeName

            Case "Level"
                If Not String.IsNullOrEmpty(elementInfo.Level) Then
                    nodeName = elementInfo.Level
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Level = nodeName

            Case "Department"
                If Not String.IsNullOrEmpty(elementInfo.Department) Then
                    nodeName = elementInfo.Department
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Department = nodeName

            Case "RoomName"
                If Not String.IsNullOrEmpty(elementInfo.RoomName) Then
                    nodeName = elementInfo.RoomName
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.RoomName = nodeName

            Case "Category"
                If Not String.IsNullOrEmpty(elementInfo.Category) Then
                    nodeName = elementInfo.Category
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Category = nodeName

            Case "Family"
                If Not String.IsNullOrEmpty(elementInfo.Family) Then
                    nodeName = elementInfo.Family
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Family = nodeName

            Case "Type"
                If Not String.IsNullOrEmpty(elementInfo.Type) Then
                    nodeName = elementInfo.Type
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Type = nodeName

            Case "SpaceName"
                If Not String.IsNullOrEmpty(elementInfo.SpaceName) Then
                    nodeName = elementInfo.SpaceName
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.SpaceName = nodeName

            Case "SpaceNumber"
                If Not String.IsNullOrEmpty(elementInfo.SpaceNumber) Then
                    nodeName = elementInfo.SpaceNumber
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.SpaceNumber = nodeName

            Case "RoomNumber"
                If Not String.IsNullOrEmpty(elementInfo.RoomNumber) Then
                    nodeName = elementInfo.RoomNumber
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.RoomNumber = nodeName

            Case "ZoneName"
                If Not String.IsNullOrEmpty(elementInfo.ZoneName) Then
                    nodeName = elementInfo.ZoneName
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.ZoneName = nodeName

            Case "Functionality"
                If Not String.IsNullOrEmpty(elementInfo.Functionality) Then
                    nodeName = elementInfo.Functionality
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Functionality = nodeName


            Case "HostType"
                If Not String.IsNullOrEmpty(elementInfo.HostType) Then
                    nodeName = elementInfo.HostType
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.HostType = nodeName

            Case "HostFamily"
                If Not String.IsNullOrEmpty(elementInfo.HostFamily) Then
                    nodeName = elementInfo.HostFamily
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.HostFamily = nodeName

            Case "Mark"
                If Not String.IsNullOrEmpty(elementInfo.Mark) Then
                    nodeName = elementInfo.Mark
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.Mark = nodeName

            Case "SystemType"
                If Not String.IsNullOrEmpty(elementInfo.SystemType) Then
                    nodeName = elementInfo.SystemType
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.SystemType = nodeName


            Case "SystemName"
                If Not String.IsNullOrEmpty(elementInfo.SystemName) Then
                    nodeName = elementInfo.SystemName
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.SystemName = nodeName

            Case "HostID"
                If Not String.IsNullOrEmpty(elementInfo.HostID) Then
                    nodeName = elementInfo.HostID
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.HostID = nodeName

            Case "HostMark"
                If Not String.IsNullOrEmpty(elementInfo.HostMark) Then
                    nodeName = elementInfo.HostMark
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.HostMark = nodeName

            Case "BID_Keynote"
                If Not String.IsNullOrEmpty(elementInfo.BID_Keynote) Then
                    nodeName = elementInfo.BID_Keynote
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.BID_Keynote = nodeName

            Case "BID_Phase"
                If Not String.IsNullOrEmpty(elementInfo.BID_Phase) Then
                    nodeName = elementInfo.BID_Phase
                Else
                    nodeName = emptyDataString
                End If
                currentFilter.BID_Phase = nodeName

            Case "Id"
                ' The Id level copies the element's Id as is, with no marker substitution, and the
                ' Id in the tag makes MatchElement compare only by Id.
                nodeName = elementInfo.Id
                currentFilter.Id = nodeName
        End Select

        ' The dictionary is new for each call, so it holds exactly this one name and filter. The
        ' loop below therefore runs once.
        If Not nameFilterDictionary.ContainsKey(nodeName) Then
            nameFilterDictionary.Add(nodeName, currentFilter)
        End If

        Dim treeSubNode As System.Windows.Forms.TreeNode
        ' Example: levels Level -> Category and an element with Level="L1" and Category "". It
        ' ends under root > "L1" > "<Empty>", and the deeper node's Tag holds Level="L1" and
        ' Category="<Empty>".
        For Each name As String In nameFilterDictionary.Keys

            ' Node Text and Name are both the value, so lookups by name find the node created for
            ' an earlier element with the same value.
            If Not treeNode.ContainsChild(name) Then
                treeSubNode = New System.Windows.Forms.TreeNode(name)
                treeSubNode.Name = name

                ' A Count of zero is treated like Nothing: the path filter is stored unmerged.
                If baseFilters IsNot Nothing AndAlso baseFilters.Count() > 0 Then
                    ' Merges the path filter with the base filters in strict mode. Single requires
                    ' exactly one merged result: it throws when the value conflicts with every
                    ' base filter or when several base filters survive. Deeper levels clone a tag
                    ' that already holds the base values, so those shared fields agree on the next
                    ' merge.
                    treeSubNode.Tag = ExtendFilters({nameFilterDictionary(name)}, baseFilters).Single()
                Else
                    treeSubNode.Tag = nameFilterDictionary(name)
                End If

                treeNode.Nodes.Add(treeSubNode)
            Else
                ' An existing child keeps the Tag set when it was first created. This element only
                ' adds to that child's subtree.
                treeSubNode = treeNode.GetChildren(name).First()
            End If

            ' The recursion ends at the last level, so each element reaches exactly one leaf per
            ' root.
            If nodeInfo.NextLevelInfo IsNot Nothing Then
                FormFilterTree(elementInfo, nodeInfo.NextLevelInfo, treeSubNode, baseFilters)
            End If
        Next

    End Sub
#End Region
End Class
