''' <summary>
''' Resolves dotted property paths such as "a.b.c" with late-bound CallByName calls, handling one
''' segment per recursion step.
''' </summary>
Public Class BinderHelper

    ''' <summary>
    ''' Reads the first segment and recurses on the rest of the path, so "a.b" reads TargetObject.a
    ''' and then that object's b.
    ''' </summary>
    Overloads Public Shared Function GetPropertyValue(ByVal TargetObject As Object, ByVal PropertyNames As String) As Object
        Dim split() As String = PropertyNames.Split(".".ToCharArray)
        Dim Prop As Object = CallByName(TargetObject, split(0), CallType.Get)
        If split.GetLength(0) = 1 Then
            Return Prop
        End If
        Return GetPropertyValue(Prop, PropertyNames.Substring(PropertyNames.IndexOf(".") + 1))
    End Function

    ''' <summary>
    ''' Returns the object that holds the last segment: for "a.b.c" it reads a, recurses with "b.c",
    ''' reads a.b and returns it. A single name returns TargetObject itself.
    ''' </summary>
    Overloads Public Shared Function GetPropertyOwner(ByVal TargetObject As Object, ByVal PropertyNames As String) As Object
        Dim split() As String = PropertyNames.Split(".".ToCharArray)
        Dim Prop As Object = CallByName(TargetObject, split(0), CallType.Get)
        If split.GetLength(0) = 1 Then
            Return TargetObject
        End If
        If split.GetLength(0) = 2 Then
            Return Prop
        End If
        Return GetPropertyOwner(Prop, PropertyNames.Substring(PropertyNames.IndexOf(".") + 1))
    End Function

    ''' <summary>
    ''' Only the last segment is returned, so "a.b.c" gives "c", and a name without dots comes back
    ''' unchanged.
    ''' </summary>
    Overloads Public Shared Function GetPropertyName(ByVal PropertyNames As String) As String
        Dim n As Integer = PropertyNames.LastIndexOf(".")
        If n = -1 Then
            Return PropertyNames
        End If
        Return PropertyNames.Substring(n + 1)
    End Function
End Class
