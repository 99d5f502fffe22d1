''' <summary>
''' Facts about the product edition the add-in runs in.
''' </summary>
Friend Class CESApp

    ''' <summary>
    ''' The edition's part of menu item ids, put between "Menu_" and the CESEnum_MenuPara number. This
    ''' edition's menu model names its items Menu_&lt;n&gt;, so the part is empty.
    ''' </summary>
    Friend Shared ReadOnly Property GetESLRMFileNum_Mp As String
        Get
            Return ""
        End Get
    End Property

End Class
