' Stand-in for the VB run-time's GetObject when the path is left out, i.e. "attach to the running
' program of this class". This machine runs no such program (AutoCAD, a CAD system, is not here),
' and its run-time's GetObject(, Class) always fails ("Cannot create ActiveX component").
'
' This is a Public Module in the global namespace. For an unqualified GetObject call in the
' program, the global namespace is searched before the project's Imports, so this function is
' chosen over Microsoft.VisualBasic.Interaction.GetObject without any change to the call.
'
' With the path left out, it returns the one "running" instance of the class whose ProgId equals
' Class. The instance is made on first use and shared after that. The class is found by searching
' the loaded assemblies for a public type with a ProgIdAttribute equal to Class (case-insensitive)
' and a public parameterless constructor. In every other case, or when no such type exists, the
' call is handed on to Interaction.GetObject.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Module GetObjectStandIn

    Private ReadOnly Running As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If String.IsNullOrEmpty(PathName) AndAlso Not String.IsNullOrEmpty([Class]) Then
            SyncLock Running
                Dim found As Object = Nothing
                If Running.TryGetValue([Class], found) Then Return found
                Dim t As Type = FindProgIdType([Class])
                If t IsNot Nothing Then
                    found = Activator.CreateInstance(t)
                    Running.Add([Class], found)
                    Return found
                End If
            End SyncLock
        End If
        Return Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function

    Private Function FindProgIdType(progId As String) As Type
        Dim own As Assembly = GetType(GetObjectStandIn).Assembly
        Dim assemblies As New List(Of Assembly) From {own}
        For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If a IsNot own Then assemblies.Add(a)
        Next
        For Each a As Assembly In assemblies
            If a.IsDynamic Then Continue For
            Dim types As Type()
            Try
                types = a.GetExportedTypes()
            Catch
                Continue For
            End Try
            For Each t As Type In types
                If Not t.IsClass OrElse t.IsAbstract Then Continue For
                Dim attr = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute), False), ProgIdAttribute)
                If attr IsNot Nothing AndAlso String.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase) AndAlso
                   t.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                    Return t
                End If
            Next
        Next
        Return Nothing
    End Function

End Module
