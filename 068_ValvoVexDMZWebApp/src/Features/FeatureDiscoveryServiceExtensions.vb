Imports System.Xml
Imports ValvoVex.DMZ.Crosscutting.Contracts

Namespace Features
''' <summary>
''' Extension methods for IFeatureDiscoveryService.
''' </summary>
Module FeatureDiscoveryServiceExtensions

    ''' <summary>
    ''' Get the list of all Features, and their about value, as XML.
    ''' </summary>
    ''' <param name="this">The instance we are extending.</param>
    ''' <param name="contextDoc">The XmlDocument used to create nodes.</param>
    ''' <returns>An element listing each Feature and whether it is enabled.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function GetAllFeaturesXml(this As IFeatureDiscoveryService, Optional contextDoc As XmlDocument = Nothing) As XmlElement

        ' Without a caller document, the nodes belong to a new one and must be imported before
        ' being added to another document.
        If (contextDoc Is Nothing) Then
            contextDoc = New XmlDocument
        End If

        Dim features As Dictionary(Of String, Boolean?) = this.GetAllFeatures

        Dim root As XmlElement = contextDoc.CreateElement("Features")
        For Each featureName As String In features.Keys
            Dim featureElement As XmlElement = contextDoc.CreateElement("Feature")
            featureElement.SetAttribute("name", featureName)
            ' A feature with no known state (Nothing) is written as "0", the same as disabled.
            featureElement.SetAttribute("enabled", If(features(featureName).GetValueOrDefault(), "1", "0"))
            root.AppendChild(featureElement)
        Next
        Return root
    End Function

    ''' <summary>
    ''' Determine if a particular feature is present with a specific state.
    ''' </summary>
    ''' <param name="this">The instance we are extending.</param>
    ''' <param name="featureName">The name of the Feature we are checking state of.</param>
    ''' <param name="isEnabled">(Optional) The state to match, True/False/, or &lt;default&gt; for any match.</param>
    ''' <returns>True for match, False for no match.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function HasFeature(this As IFeatureDiscoveryService, featureName As String, Optional isEnabled As Boolean? = Nothing) As Boolean

        Dim features As Dictionary(Of String, Boolean?) = this.GetAllFeatures

        ' A missing feature returns False whatever isEnabled holds.
        If Not features.ContainsKey(featureName) Then
            Return False
        End If

        If Not isEnabled.HasValue Then
            Return True
        End If

        ' Both sides are Boolean?, so a match needs a stored state equal to the requested one.
        Return Nullable.Equals(features(featureName), isEnabled)
    End Function

End Module
End Namespace
