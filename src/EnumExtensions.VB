Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Module EnumExtensions
    <Extension()> Public Function GetDescription(value As [Enum]) As String
        ' Get the type
        Dim enumType As Type = value.GetType()
        ' Get fieldinfo for this type
        Dim name As String = [Enum].GetName(enumType, value)
        If name IsNot Nothing Then
            Dim fieldInfo As FieldInfo = enumType.GetField(name)
            If fieldInfo IsNot Nothing Then
                Dim attr As DescriptionAttribute = TryCast(Attribute.GetCustomAttribute(fieldInfo, GetType(DescriptionAttribute)), DescriptionAttribute)
                If attr IsNot Nothing Then
                    Return attr.Description
                End If
            End If
        End If
        Return Nothing
    End Function
End Module
