''' <summary>
''' Declares one lookup that takes a user ID and returns a WizardMetadataDto for that user.
''' </summary>
Public Interface IWizardMetadataService
    Function GetWizardMetadata(userId As String) As WizardMetadataDto
End Interface
