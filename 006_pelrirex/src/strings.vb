''' <summary>
''' The plant assets page texts, read in XAML through x:Static, so they are properties and the
''' lower-case name must stay. The Strings1 wrappers are reachable under this name too.
''' </summary>
Public Class strings
    Inherits Strings1

    ''' <summary>
    ''' Each getter reads StringsLabels again on every access, using the property name as the key. A
    ''' key missing from the resources gives Nothing, which shows as empty text in the bound
    ''' control.
    ''' </summary>
    Public Shared ReadOnly Property WelcomeToPlantAssets As String
        Get
            Return StringsLabels.Text("WelcomeToPlantAssets")
        End Get
    End Property
    Public Shared ReadOnly Property WelcomeToPlantAssetsDescription1 As String
        Get
            Return StringsLabels.Text("WelcomeToPlantAssetsDescription1")
        End Get
    End Property
    ''' <summary>
    ''' The three link texts are read from separate keys, so each can be translated on its own.
    ''' </summary>
    Public Shared ReadOnly Property WelcomethisinformationLink As String
        Get
            Return StringsLabels.Text("WelcomethisinformationLink")
        End Get
    End Property
    Public Shared ReadOnly Property WelcomethisinformationLink2 As String
        Get
            Return StringsLabels.Text("WelcomethisinformationLink2")
        End Get
    End Property
    Public Shared ReadOnly Property WelcomethisinformationLink3 As String
        Get
            Return StringsLabels.Text("WelcomethisinformationLink3")
        End Get
    End Property
    ''' <summary>
    ''' FromServerAssetList and ServerAssetList read different keys, and one does not build on the
    ''' other.
    ''' </summary>
    Public Shared ReadOnly Property FromServerAssetList As String
        Get
            Return StringsLabels.Text("FromServerAssetList")
        End Get
    End Property
    Public Shared ReadOnly Property WelcometooneOfyourImpor As String
        Get
            Return StringsLabels.Text("WelcometooneOfyourImpor")
        End Get
    End Property
    Public Shared ReadOnly Property ServerAssetList As String
        Get
            Return StringsLabels.Text("ServerAssetList")
        End Get
    End Property
    Public Shared ReadOnly Property AssetType As String
        Get
            Return StringsLabels.Text("AssetType")
        End Get
    End Property
    ''' <summary>
    ''' Reads the plain "Total" key that the plant assets page uses as its caption.
    ''' </summary>
    Public Shared ReadOnly Property Total As String
        Get
            Return StringsLabels.Text("Total")
        End Get
    End Property
End Class
