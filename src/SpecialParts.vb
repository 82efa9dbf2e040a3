' Places a special part at an insertion matrix and attaches a named block to it.
Imports ASCADBase = Autodesk.AdvanceSteel.CADAccess
Imports ASModelling = Autodesk.AdvanceSteel.Modelling
Imports ASConstruction = Autodesk.AdvanceSteel.ConstructionTypes
Imports ASCADDatabase = Autodesk.AdvanceSteel.CADLink.Database
Imports ASConstructionTypes = Autodesk.AdvanceSteel.ConstructionTypes
Imports ASModeler = Autodesk.AdvanceSteel.Modeler
Imports ASDra = Autodesk.AdvanceSteel.Drawing
Imports ASGeometry = Autodesk.AdvanceSteel.Geometry
Module SpecialParts

    Public Function CreateSpecialPart(BlockName As String, InsertMatrix As ASGeometry.Matrix3d) As ASModelling.SpecialPart
        Dim SP As ASModelling.SpecialPart = Nothing
        SP = New ASModelling.SpecialPart(InsertMatrix)
        SP.WriteToDb()
        ' The part is written to the database before the block is set, and the block id is rebuilt
        ' from the pointer that GetBlockName gives.
        SP.SetBlock(New ASCADDatabase.ObjectId(AcadToolFunctions.GetBlockName(BlockName).OldIdPtr), 1)
        Return SP
    End Function

End Module
