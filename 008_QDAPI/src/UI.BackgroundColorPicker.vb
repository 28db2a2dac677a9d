Namespace QDAPI
Partial Public Class UI

    'Columns
    'Add Column
    'Paste selected columns
    ''' <summary>
    ''' Button51 is Private, unlike its Friend neighbours, so only code inside UI can reach it.
    ''' Other types in the assembly cannot.
    ''' </summary>
    Private WithEvents Button51 As QDAPI.Elegant.Ui.Button

    ''' <summary>
    ''' DropDownPaintBackGround is Public, so code outside this assembly can read it or replace it.
    ''' A replacement still rewires any Handles clauses in UI to the new picker.
    ''' </summary>
    Public WithEvents DropDownPaintBackGround As QDAPI.Elegant.Ui.DropDownColorPicker




End Class
End Namespace
