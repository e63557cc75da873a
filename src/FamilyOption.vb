Imports Autodesk.Revit.DB

''' <summary>
''' Load options that load a family already in the document again, its parameter values
''' overwritten.
''' </summary>
Public Class FamilyOption
  Implements IFamilyLoadOptions

  Public Function OnFamilyFound(ByVal familyInUse As Boolean, ByRef overwriteParameterValues As Boolean) As Boolean Implements IFamilyLoadOptions.OnFamilyFound
    overwriteParameterValues = True
    Return True
  End Function
End Class
