' Stand-in for Windows' WMI (System.Management) on machines that have none. It reads the
' instances from the text file that the environment variable WMI_DATA names: each header such as
' [Win32_Processor] starts one more instance of that class, and the Property=Value lines under it
' are its properties.

''' <summary>
''' ManagementClass - the instances of one WMI class, read from the WMI_DATA file
''' </summary>
Public Class ManagementClass

    Private _Path As String

    Public Sub New(ByVal path As String)
        _Path = path
    End Sub

    ''' <summary>
    ''' Throws when WMI_DATA names no readable file, as WMI does when it can not be reached.
    ''' </summary>
    Public Function GetInstances() As ManagementObjectCollection
        Dim _Instances As New ManagementObjectCollection
        Dim _Instance As ManagementObject = Nothing
        For Each strLine As String In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("WMI_DATA"))
            strLine = strLine.Trim()
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                ' Properties under a header of another class are passed over.
                _Instance = Nothing
                If String.Equals(strLine.Substring(1, strLine.Length - 2), _Path, StringComparison.OrdinalIgnoreCase) Then
                    _Instance = New ManagementObject
                    _Instances.Add(_Instance)
                End If
            ElseIf strLine.Contains("=") And Not IsNothing(_Instance) Then
                Dim intPos As Integer = strLine.IndexOf("=")
                _Instance.Properties(strLine.Substring(0, intPos).Trim()) = strLine.Substring(intPos + 1).Trim()
            End If
        Next
        Return _Instances
    End Function

End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

Public Class ManagementObject

    Friend Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A property that the instance does not list reads as Nothing, as a null WMI property does.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Dim strValue As String = Nothing
            Properties.TryGetValue(propertyName, strValue)
            Return strValue
        End Get
    End Property

End Class
