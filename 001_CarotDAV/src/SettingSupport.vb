' Compares settings objects by reflection. IsSameType requires the exact same runtime type.
' IsSameContents first checks identity and type, then makes a cheap pass over null, primitive and
' enum fields so it can fail early. A second pass compares the remaining fields by identity, by
' element-wise recursion for collections, or by Equals.
Option Strict On
Option Explicit On

Imports System.Reflection

Public NotInheritable Class SettingSupport
    Private Sub New()

    End Sub

    Public Shared Function IsSameType(ByVal object1 As Object, ByVal object2 As Object) As Boolean
        If object1 Is Nothing OrElse object2 Is Nothing Then
            ' Both Nothing gives True; exactly one Nothing gives False.
            Return object2 Is Nothing AndAlso object1 Is Nothing
        End If

        ' This is exact type identity, so a base-class object and a derived-class object count as
        ' different.
        If object1.GetType Is object2.GetType Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function IsSameContents(ByVal object1 As Object, ByVal object2 As Object, ByVal includenonpublic As Boolean) As Boolean
        ' This also covers both arguments being Nothing.
        If Object.ReferenceEquals(object1, object2) Then
            Return True
        End If

        If IsSameType(object1, object2) = False Then
            Return False
        End If

        ' Without DeclaredOnly, inherited public fields are included, but private fields of base
        ' classes are not returned even with NonPublic.
        Dim fl As BindingFlags = BindingFlags.Instance Or BindingFlags.Public
        If includenonpublic Then
            fl = fl Or BindingFlags.NonPublic
        End If
        Dim fields As FieldInfo() = object1.GetType.GetFields(fl)
        ' First pass: a field that is Nothing in object1 must also be Nothing in object2, and
        ' primitive or enum fields must be Equal. String is not primitive and waits for the second
        ' pass.
        For Each fi As FieldInfo In fields
            Dim obj1value As Object = fi.GetValue(object1)
            If obj1value Is Nothing Then
                If fi.GetValue(object2) Is Nothing = False Then
                    Return False
                End If
            ElseIf fi.FieldType.IsPrimitive OrElse fi.FieldType.IsEnum Then
                If obj1value.Equals(fi.GetValue(object2)) = False Then
                    Return False
                End If
            End If
        Next

        ' Second pass: only non-null fields that are neither primitive nor enum remain to be
        ' checked.
        For Each fi As FieldInfo In fields
            Dim value1 = fi.GetValue(object1)
            Dim value2 = fi.GetValue(object2)
            If value1 Is Nothing Then
                Continue For
            End If
            If fi.FieldType.IsPrimitive OrElse fi.FieldType.IsEnum Then
                Continue For
            End If

            ' Boxed value-type fields are new objects on each GetValue, so the identity shortcut
            ' is limited to reference types.
            If fi.FieldType.IsValueType = False Then
                If Object.ReferenceEquals(value1, value2) Then
                    Continue For
                End If
            End If

            If TypeOf value1 Is System.Collections.ICollection Then
                Dim value1col As System.Collections.ICollection = DirectCast(value1, System.Collections.ICollection)
                Dim value2col As System.Collections.ICollection = DirectCast(value2, System.Collections.ICollection)

                ' Collections of different sizes fail at once, for example counts of 2 and 3.
                If value2col Is Nothing OrElse value1col.Count <> value2col.Count Then
                    Return False
                End If

                Dim enumer1 As System.Collections.IEnumerator = value1col.GetEnumerator()
                Dim enumer2 As System.Collections.IEnumerator = value2col.GetEnumerator()
                While enumer1.MoveNext AndAlso enumer2.MoveNext
                    ' Elements are compared recursively in enumeration order, so each pair must
                    ' have the same exact type.
                    If IsSameContents(enumer1.Current, enumer2.Current, includenonpublic) = False Then
                        Return False
                    End If
                End While
            ElseIf value1.Equals(value2) = False Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
