''' <summary>
''' The data set that Form1's designer creates and binds BindingSource1 to.
''' </summary>
Public Class picsDataSet1
    Inherits DataSet
End Class
