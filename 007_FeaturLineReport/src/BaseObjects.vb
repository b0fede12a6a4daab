Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Civil.ApplicationServices

''' <summary>
''' The active drawing's document and its civil document, as the palette's handlers use them.
''' </summary>
Public Module BaseObjects

    Public AcadDoc As Document
    Public CivilDoc As CivilDocument

    ''' <summary>
    ''' Takes the active drawing's documents; False when no drawing is open.
    ''' </summary>
    Public Function GetBaseObjects() As Boolean
        AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If AcadDoc Is Nothing Then Return False
        CivilDoc = CivilDocument.GetCivilDocument(AcadDoc.Database)
        Return CivilDoc IsNot Nothing
    End Function

End Module
