' Stand-in for the Windows Scripting Runtime's Dictionary (scrrun.dll), which the add-in makes with
' CreateObject("Scripting.Dictionary"). That COM server does not exist off Windows.
Imports System.Runtime.InteropServices

Namespace Scripting

    ''' <summary>
    ''' Keys and items in the order they were added; reading a missing key adds it, as the original
    ''' does. Under Mono, CreateObject finds this class by scanning the assemblies beside the caller
    ''' for a class whose ProgId (else full name) is the one asked for.
    ''' </summary>
    <ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Private ReadOnly order As New List(Of Object)
        Private ReadOnly values As New Dictionary(Of Object, Object)

        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            If values.ContainsKey(Key) Then Throw New ArgumentException("This key is already associated with an element of this collection.")
            order.Add(Key)
            values.Add(Key, Item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return order.Count
            End Get
        End Property

        Public Function Keys() As Object()
            Return order.ToArray()
        End Function

        Public Function Items() As Object()
            Return order.Select(Function(k) values(k)).ToArray()
        End Function

        Default Public Property Item(ByVal Key As Object) As Object
            Get
                If Not values.ContainsKey(Key) Then Add(Key, Nothing)
                Return values(Key)
            End Get
            Set(ByVal value As Object)
                If Not values.ContainsKey(Key) Then order.Add(Key)
                values(Key) = value
            End Set
        End Property
    End Class
End Namespace
