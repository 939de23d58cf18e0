''' <summary>
''' Pairs two DataRow references in public fields so they travel as one object.
''' </summary>
Public Class objLvwTagContainer
    Public myBuIndiDataRow As DataRow
    Public myBuBestaDataRow As DataRow


End Class
