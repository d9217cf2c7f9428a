''' <summary>
''' Holds the running add-in and the factory its host handed in; ThisAddIn.Designer.vb sets both.
''' </summary>
Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As Global.Outlook_Integration2010.ThisAddIn
    Friend Shared Factory As Global.Microsoft.Office.Tools.Outlook.Factory
End Class
