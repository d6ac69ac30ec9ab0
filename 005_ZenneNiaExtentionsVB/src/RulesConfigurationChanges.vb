' Keeps a saved XML record of per-rule parameter overrides and drops an override once its rule's
' settings no longer match the ones it was saved against. Deserialize loads the file or creates a
' fresh empty one, and must run first so that Items is never Nothing. GetParameterSet and Update
' both go through GetItem, which hands back an entry only when its stored baseline
' RulesConfigurationItem still equals the current item field by field. Each Add, overwrite or
' removal is written back to the file at once.
Imports System.Collections.Generic
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.InsertElements.ByCategory
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters

''' <summary>
''' One saved override: the parameter set chosen for a rule, plus the rule configuration it was
''' chosen under.
''' </summary>
Public Class RulesConfigurationChangesItem

    Public RuleUID As Guid

    Public ParameterSet As RuleParameterSet

    ''' <summary>
    ''' Baseline for Check; an entry without one never counts as current.
    ''' </summary>
    Public OldRulesConfigurationItem As RulesConfigurationItem

    ''' <summary>
    ''' True only when all nine compared settings are equal, e.g. a different LayoutRule alone gives
    ''' False. A Nothing rci throws on the first property access, and the catch turns that into
    ''' False.
    ''' </summary>
    Public Function Check(rci As RulesConfigurationItem) As Boolean
        Try
            If Me.OldRulesConfigurationItem Is Nothing Then
                Return False
            End If

            If Me.OldRulesConfigurationItem.DistributionBy = rci.DistributionBy And _
                Me.OldRulesConfigurationItem.DistributionOn = rci.DistributionOn And _
                Me.OldRulesConfigurationItem.InsertFamilyType = rci.InsertFamilyType And _
                Me.OldRulesConfigurationItem.Justification = rci.Justification And _
                Me.OldRulesConfigurationItem.LayoutDirection = rci.LayoutDirection And _
                Me.OldRulesConfigurationItem.LayoutRule = rci.LayoutRule And _
                Me.OldRulesConfigurationItem.RelatedCategory = rci.RelatedCategory And _
                Me.OldRulesConfigurationItem.Rule = rci.Rule And _
                Me.OldRulesConfigurationItem.SEExtensionOption = rci.SEExtensionOption Then

                Return True
            End If
        Catch ex As System.Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Looks up the rule by the baseline's RuleUID and compares against it; any failure in the
    ''' lookup or the comparison yields False.
    ''' </summary>
    Public Function Check(configuration As RulesConfiguration) As Boolean
        Try
            If Me.OldRulesConfigurationItem Is Nothing Then
                Return False
            End If

            Dim rci As RulesConfigurationItem = configuration.GetItem(Me.OldRulesConfigurationItem.RuleUID)

            If Me.Check(rci) Then
                Return True
            End If
        Catch ex As System.Exception
        End Try

        Return False
    End Function

End Class

Public Class RulesConfigurationChanges

    ''' <summary>
    ''' Files whose Version is not "1.1" are discarded on load.
    ''' </summary>
    Public Version As String

    Public Items As List(Of RulesConfigurationChangesItem)

    ''' <summary>
    ''' Returns a usable object in every path: a missing, unreadable or wrong-version file is
    ''' replaced by an empty version "1.1" list that is saved immediately.
    ''' </summary>
    Public Shared Function Deserialize() As RulesConfigurationChanges
        Dim RulesConfigurationChanges As New RulesConfigurationChanges

        Try
            RulesConfigurationChanges = CType(ApplicationData.DeserializeXml(RulesConfigurationChanges.GetType, "_RulesConfigurationChanges.xml"), RulesConfigurationChanges)

            If Not RulesConfigurationChanges Is Nothing AndAlso _
                RulesConfigurationChanges.Version <> "1.1" Then
                ' Deletes the old-format file so it is not read again.
                ApplicationData.DeleteFile("_RulesConfigurationChanges.xml")
                RulesConfigurationChanges = Nothing
            End If
        Catch ex As System.Exception
            RulesConfigurationChanges = Nothing
        End Try

        If RulesConfigurationChanges Is Nothing Then
            RulesConfigurationChanges = New RulesConfigurationChanges
            RulesConfigurationChanges.Version = "1.1"
            RulesConfigurationChanges.Items = New List(Of RulesConfigurationChangesItem)
            RulesConfigurationChanges.Serialize()
        End If

        Return RulesConfigurationChanges
    End Function

    Private Sub Serialize()
        ApplicationData.SerializeXml(Me, "_RulesConfigurationChanges.xml")
    End Sub

    Public Function GetParameterSet(rci As RulesConfigurationItem) As RuleParameterSet
        Try
            Dim RulesConfigurationChangesItem As RulesConfigurationChangesItem = Me.GetItem(rci)
            If Not RulesConfigurationChangesItem Is Nothing Then
                Return RulesConfigurationChangesItem.ParameterSet
            End If
        Catch ex As System.Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Any stale entry has already been removed by GetItem, so a changed rule gets a new entry
    ''' whose baseline is the rci passed here.
    ''' </summary>
    Public Sub Update(parameterSet As RuleParameterSet, rci As RulesConfigurationItem)
        Dim changesItem As RulesConfigurationChangesItem = Me.GetItem(rci)

        If Not changesItem Is Nothing Then
            changesItem.ParameterSet = parameterSet
            Me.Serialize()
        Else
            Dim NewItem As New RulesConfigurationChangesItem
            NewItem.RuleUID = rci.RuleUID
            NewItem.ParameterSet = parameterSet
            NewItem.OldRulesConfigurationItem = rci
            Me.Items.Add(NewItem)
            Me.Serialize()
        End If
    End Sub

    ''' <summary>
    ''' If the matching entry's baseline differs from rci, the entry is deleted and saved, and
    ''' Nothing is returned, so the caller falls back to default parameters.
    ''' </summary>
    Private Function GetItem(rci As RulesConfigurationItem) As RulesConfigurationChangesItem
        Try
            For Each Item As RulesConfigurationChangesItem In Me.Items
                If Item.RuleUID = rci.RuleUID Then
                    If Item.Check(rci) Then
                        Return Item
                    Else
                        Me.Items.Remove(Item)
                        Me.Serialize()
                        ' Leaving the loop right after Remove keeps the For Each from moving on
                        ' over the changed list.
                        Exit For
                    End If
                End If
            Next
        Catch ex As System.Exception
        End Try

        Return Nothing
    End Function
End Class
