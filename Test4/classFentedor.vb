''' <summary>
''' Data access for the customer and web SMS panel tables. Its callers check tblMoshtariha and
''' almasaccounting.tblTamdid, which classAlmas's callers write, so it uses the same catalog.
''' </summary>
Public Class classFentedor
    Inherits classAlmas
End Class
