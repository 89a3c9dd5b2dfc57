''' <summary>
''' Item of the program's lists: one line of text, primary or secondary, with an optional thumbnail.
''' The list numbers it (Index) and raises OnClick with the item as Sender when it is tapped.
''' </summary>
Public Class MyPanelItem1
    Inherits BribeRia.SenseSDK.SensePanelItemBase

    Public Property PrimaryText As String = String.Empty
    Public Property SecondaryText As String = String.Empty
    Public Property Thumbnail As Microsoft.Drawing.IImage
    Public Property ButtonAnimation As Boolean

    Public Overrides ReadOnly Property DisplayText() As String
        Get
            If PrimaryText <> "" Then Return PrimaryText
            Return SecondaryText
        End Get
    End Property
End Class
