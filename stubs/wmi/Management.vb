Imports System.Collections.Generic
Imports System.IO

' Stand-in for WMI, which is part of the Windows host and can't be had here. The instances of a
' class come from the file <ClassName>.txt in the working directory: one instance per block of
' Property=Value lines, blocks parted by a blank line. No file gives no instances, and a property
' that a block does not name is Nothing.
Namespace System.Management

    Public Class ManagementObject
        Private ReadOnly m_properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                m_properties.TryGetValue(propertyName, value)
                Return value
            End Get
        End Property

        Friend Shared Function ReadInstances(ByVal className As String) As List(Of ManagementObject)
            Dim instances As New List(Of ManagementObject)
            Dim current As ManagementObject = Nothing
            Dim fileName As String = className.Trim & ".txt"

            If Not File.Exists(fileName) Then Return instances
            For Each line As String In File.ReadAllLines(fileName)
                If line.Trim = "" Then
                    current = Nothing
                ElseIf line.Contains("=") Then
                    If current Is Nothing Then
                        current = New ManagementObject
                        instances.Add(current)
                    End If
                    current.m_properties(line.Substring(0, line.IndexOf("=")).Trim) = line.Substring(line.IndexOf("=") + 1).Trim
                End If
            Next
            Return instances
        End Function
    End Class

    Public Class ManagementClass
        Private ReadOnly m_path As String

        Public Sub New(ByVal path As String)
            m_path = path
        End Sub

        Public Function GetInstances() As List(Of ManagementObject)
            Return ManagementObject.ReadInstances(m_path)
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly m_query As String

        Public Sub New(ByVal scope As String, ByVal queryString As String)
            m_query = queryString
        End Sub

        ' The class is the name after From in the query, e.g. "Select * From MS_SystemInformation".
        Public Function [Get]() As List(Of ManagementObject)
            Dim fromAt As Integer = m_query.ToLowerInvariant.LastIndexOf(" from ")
            Return ManagementObject.ReadInstances(m_query.Substring(fromAt + 6).Split(" "c)(0))
        End Function
    End Class

End Namespace
