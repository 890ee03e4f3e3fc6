' Walks a business object graph by reflection and reports every broken validation rule in it,
' either as indented text or as nested ArrayLists. GetRulesString and GetRulesList use the same
' traversal. For each type level, from the object's runtime class up to a framework base, they
' read the instance fields declared at that level. They recurse into child business objects and
' into the items of child collections, then add the object's own broken rules. GetFriendlyName
' labels each node, and the two public Shared functions start the recursion at level zero.
Imports System.Reflection

Public Class ActiveBrokenRules

    ''' <summary>
    ''' The base-type walk stops once it reaches any of these four types, so fields declared on them
    ''' or above them are never scanned.
    ''' </summary>
    Private Shared BindableType As System.Type = GetType(Core.BindableBase)
    Private Shared CollectionType As System.Type = GetType(CollectionBase)
    Private Shared ReadOnlyType As System.Type = GetType(ReadOnlyBase)
    Private Shared ObjectType As System.Type = GetType(Object)

    ''' <summary>
    ''' Matches the type itself as well as any of its ancestors.
    ''' </summary>
    Private Shared Function TypeInheritsFrom(ByVal TypeToCheck As System.Type, _
        ByVal CheckAgainst As System.Type) As Boolean

        Dim Walk As System.Type = TypeToCheck
        Do Until Walk.BaseType Is Nothing
            If Walk Is CheckAgainst Then
                Return True
            End If
            Walk = Walk.BaseType
        Loop
        Return False

    End Function

    ''' <summary>
    ''' Builds the text report for obj, with three spaces of indent per level. It returns an empty
    ''' string when neither obj nor anything beneath it has a broken rule, which lets callers drop
    ''' clean branches. Example at Level 0: a root with rule R and a child collection holding one
    ''' failing item gives the root name at column 0, R at column 3, the collection name at 3, the
    ''' item name at 6 and the item's rules at 9.
    ''' </summary>
    Private Shared Function GetRulesString(ByVal obj As Object, _
        Optional ByVal Level As Integer = 0, _
        Optional ByVal InCollection As Boolean = False) As String

        Dim Childrules As String = ""

        Dim typeToCheck As System.Type = obj.GetType

        Do

            Dim fields As System.Reflection.FieldInfo() = _
                typeToCheck.GetFields(BindingFlags.NonPublic _
                Or BindingFlags.Instance Or BindingFlags.Public)

            For Each f As FieldInfo In fields
                ' GetFields also returns inherited public fields, so this filter handles each
                ' field only at the level that declares it, never twice.
                If f.DeclaringType Is typeToCheck Then

                    Dim val As Object = f.GetValue(obj)

                    If Not val Is Nothing Then

                        ' Fields marked NotUndoable are not followed.
                        If Not Attribute.IsDefined(f, GetType(NotUndoableAttribute)) Then

                            If TypeInheritsFrom(val.GetType, GetType(BusinessCollectionBase)) Then

                                Dim collRules As String = ""

                                ' Items report at Level + 2 so that they sit one indent under the
                                ' collection heading, which is written at Level + 1.
                                For Each childObject As Object In DirectCast(val, BusinessCollectionBase)

                                    If Not childObject Is Nothing Then

                                        Dim rules As String = _
                                            GetRulesString(childObject, Level + 2, True)

                                        collRules = collRules & rules

                                    End If

                                Next

                                ' The collection heading is written only when at least one item
                                ' reported something.
                                If Not collRules = "" Then
                                    Childrules = Childrules & _
                                        Microsoft.VisualBasic.Space((Level + 1) * 3) & _
                                        GetFriendlyName(val) & vbCrLf & collRules
                                End If

                            ElseIf TypeInheritsFrom(val.GetType, GetType(BusinessBase)) Then

                                ' A single child writes its own heading at the next level, so no
                                ' extra heading is added here.
                                Dim rules As String = _
                                    GetRulesString(val, Level + 1)

                                Childrules = Childrules & rules

                            End If

                        End If

                    End If

                End If
            Next

            ' Do...Loop Until runs the body before the test, so the runtime type's own fields are
            ' always scanned, even when it is one of the stop types.
            typeToCheck = typeToCheck.BaseType

            ' Stop processing at Bindable or Collection-level type
        Loop Until typeToCheck Is BindableType _
            Or typeToCheck Is CollectionType _
            Or typeToCheck Is ReadOnlyType _
            Or typeToCheck Is ObjectType

        Dim ObjectRules As String = ""
        If TypeOf (obj) Is BusinessBase Then

            For Each Rule As BrokenRules.Rule In CType(obj, BusinessBase).GetBrokenRulesCollection()

                ObjectRules = ObjectRules & Microsoft.VisualBasic.Space((Level + 1) * 3) & Rule.Description & vbCrLf

            Next

        End If

        Dim Rows As String = ""
        ' An object with no broken rules of its own still gets a heading when a descendant has
        ' one, so the path down to the failing child stays visible.
        If Not ObjectRules = "" OrElse Not Childrules = "" Then

            Rows = Rows & Microsoft.VisualBasic.Space(Level * 3) & GetFriendlyName(obj) & vbCrLf & ObjectRules & Childrules

        End If

        Return Rows

    End Function

    ''' <summary>
    ''' Uses the same traversal as GetRulesString, but each node that has something to report
    ''' becomes a three-item ArrayList: friendly name, list of its own rule descriptions, list of
    ''' child entries. A clean node yields an empty list. A child entry is either such a row or a
    ''' two-item list holding a collection name and its failing items' rows.
    ''' </summary>
    Private Shared Function GetRulesList(ByVal obj As Object, _
        Optional ByVal Level As Integer = 0, _
        Optional ByVal InCollection As Boolean = False) As ArrayList

        Dim Childrules As New ArrayList

        Dim typeToCheck As System.Type = obj.GetType

        Do

            Dim fields As System.Reflection.FieldInfo() = _
                typeToCheck.GetFields(BindingFlags.NonPublic _
                Or BindingFlags.Instance Or BindingFlags.Public)

            For Each f As FieldInfo In fields
                If f.DeclaringType Is typeToCheck Then

                    Dim val As Object = f.GetValue(obj)

                    If Not val Is Nothing Then

                        If Not Attribute.IsDefined(f, GetType(NotUndoableAttribute)) Then

                            If TypeInheritsFrom(val.GetType, GetType(BusinessCollectionBase)) Then

                                Dim collRules As New ArrayList

                                For Each childObject As Object In DirectCast(val, BusinessCollectionBase)

                                    If Not childObject Is Nothing Then

                                        Dim rules As ArrayList = _
                                            GetRulesList(childObject, Level + 1, True)

                                        ' A child row has either zero or three items, so a count
                                        ' above one means the item reported something.
                                        If rules.Count > 1 Then

                                            collRules.Add(rules)

                                        End If

                                    End If

                                Next

                                If collRules.Count > 0 Then
                                    Dim collEntry As New ArrayList
                                    collEntry.Add(GetFriendlyName(val))
                                    collEntry.Add(collRules)

                                    Childrules.Add(collEntry)
                                End If

                            ElseIf TypeInheritsFrom(val.GetType, GetType(BusinessBase)) Then

                                Dim rules As ArrayList = _
                                    GetRulesList(val, Level + 1)

                                If rules.Count > 0 Then

                                    Childrules.Add(rules)

                                End If

                            End If

                        End If

                    End If

                End If
            Next

            typeToCheck = typeToCheck.BaseType

            ' Stop processing at Bindable or Collection-level type
        Loop Until typeToCheck Is BindableType _
            Or typeToCheck Is CollectionType _
            Or typeToCheck Is ReadOnlyType _
            Or typeToCheck Is ObjectType

        Dim ObjectRules As New ArrayList
        If TypeOf (obj) Is BusinessBase Then

            For Each Rule As BrokenRules.Rule In CType(obj, BusinessBase).GetBrokenRulesCollection()

                ObjectRules.Add(Rule.Description)

            Next

        End If

        Dim Rows As New ArrayList
        If ObjectRules.Count > 0 OrElse Childrules.Count > 0 Then

            Rows.Add(GetFriendlyName(obj))
            Rows.Add(ObjectRules)
            Rows.Add(Childrules)

        End If

        Return Rows

    End Function

    ''' <summary>
    ''' Active business objects and collections are labelled by their own ToString, and anything
    ''' else by its type name, always in square brackets.
    ''' </summary>
    Private Shared Function GetFriendlyName(ByVal obj As Object) As String

        If TypeInheritsFrom(obj.GetType, GetType(ActiveBusinessBase)) Then

            Return "[" & DirectCast(obj, ActiveBusinessBase).ToString & "]"

        ElseIf TypeInheritsFrom(obj.GetType, GetType(ActiveBusinessCollectionBase)) Then

            Return "[" & DirectCast(obj, ActiveBusinessCollectionBase).ToString & "]"

        Else

            Return "[" & obj.GetType.Name & "]"
        End If

    End Function

    ''' <summary>
    ''' Starts at Level 0. A target with no broken rules anywhere yields an empty string here or an
    ''' empty list below.
    ''' </summary>
    Public Shared Function GetRulesAsString(ByVal Target As Object) As String

        Return GetRulesString(Target)

    End Function

    Public Shared Function GetRulesAsList(ByVal Target As Object) As ArrayList

        Return GetRulesList(Target)

    End Function

End Class
