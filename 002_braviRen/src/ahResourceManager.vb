' Loads a .resx XML file from App_GlobalResources under the instance path for the current UI
' culture and looks up string values in it. The constructor picks the file by walking from the
' specific culture to its parents, and finally to the culture-neutral file.
Imports System.IO
Imports System.Xml

Public Class ahResourceManager


    Private xmlResource As XmlDocument = Nothing

    Private Shared SLASH As String = Path.DirectorySeparatorChar

    Public Sub New(ByVal resourceType As String)
        Dim uiCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentUICulture
        LoadResourceFile(uiCulture, resourceType)
    End Sub
    Private Sub LoadResourceFile(ByVal culture As Globalization.CultureInfo, ByVal resourceType As String)

        Dim resourceURL As String

        Dim isBaseResource As Boolean = False
        ' Example: culture fr-CA tries resourceType.fr-CA.resx, then fr, then the invariant
        ' culture, whose empty Name selects resourceType.resx; if that file is missing too,
        ' xmlResource stays Nothing.
        If IsNothing(culture) Or String.IsNullOrEmpty(culture.Name) Then
            resourceURL = ahUtility.GetInstancePhysicalPath() & SLASH & "App_GlobalResources" & SLASH & resourceType & ".resx"
            isBaseResource = True
        Else
            resourceURL = ahUtility.GetInstancePhysicalPath() & SLASH & "App_GlobalResources" & SLASH & resourceType & "." & culture.Name & ".resx"
        End If

        If File.Exists(resourceURL) Then
            xmlResource = New XmlDocument
            xmlResource.Load(resourceURL)
        Else
            If (Not isBaseResource) Then
                LoadResourceFile(culture.Parent, resourceType)
            End If
        End If
    End Sub
    Public Function GetResourceObject(ByVal resourceKey As String) As String

        Dim resourceValue As String = String.Empty
        If Not IsNothing(xmlResource) Then
            ' Returns the value text of the first data element named by the key, or "" when no
            ' file loaded or nothing matches.
            Dim dataNode As XmlNode = xmlResource.SelectSingleNode(String.Format("//data[@name=""{0}""]/value", resourceKey))
            If Not IsNothing(dataNode) Then
                resourceValue = dataNode.InnerText
            End If
        End If

        Return resourceValue

    End Function
End Class
