' Late-bound helpers for COM objects. They get or set a property, or call a method, by name
' through Type.InvokeMember, passing TConvert.Culture_enUS as the culture so that argument
' conversion does not depend on the user's regional settings. A further helper releases a
' runtime-callable wrapper completely.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class TComInterop

    ' Appeler une propriété COM en garantissant l'internationalisation de la donnée
    Public Shared Function SetPropertyInternational(ByVal target As Object, ByVal name As String, ByVal ParamArray parameters() As Object) As Object
        ' With SetProperty, InvokeMember takes the new value as the last element of parameters;
        ' any index arguments come before it.
        Return target.GetType.InvokeMember(name, _
                        BindingFlags.Instance Or BindingFlags.Public Or _
                        BindingFlags.SetProperty, _
                        Nothing, _
                        target, _
                        parameters, _
                        TConvert.Culture_enUS)
    End Function

    ' Appeler une propriété COM en garantissant l'internationalisation de la donnée
    Public Shared Function GetPropertyInternational(ByVal target As Object, ByVal name As String, ByVal ParamArray parameters() As Object) As Object
        Return target.GetType.InvokeMember(name, _
                        BindingFlags.Instance Or BindingFlags.Public Or _
                        BindingFlags.GetProperty, _
                        Nothing, _
                        target, _
                        parameters, _
                        TConvert.Culture_enUS)
    End Function

    ' Appeler une méthode COM en garantissant l'internationalisation de la donnée
    Public Shared Function InvokeMethodInternational(ByVal target As Object, ByVal name As String, ByVal ParamArray parameters() As Object) As Object
        Return target.GetType.InvokeMember(name, _
                        BindingFlags.Instance Or BindingFlags.Public Or _
                        BindingFlags.InvokeMethod, _
                        Nothing, _
                        target, _
                        parameters, _
                        TConvert.Culture_enUS)
    End Function

    ' Libère une interface COM
    Public Shared Sub ReleaseComObject(ByRef o As Object)
        If Not o Is Nothing Then
            Try
                ' ReleaseComObject returns the wrapper's remaining reference count, so the loop
                ' runs until every reference held in this process is gone, including references
                ' taken elsewhere. Exceptions are ignored, and o is set to Nothing through ByRef
                ' either way.
                While Marshal.ReleaseComObject(o) > 0
                End While
            Catch ex As Exception
            End Try
            o = Nothing
        End If
    End Sub

End Class
