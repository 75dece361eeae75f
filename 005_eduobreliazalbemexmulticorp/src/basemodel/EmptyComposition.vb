Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
Partial Public Class EmptyComposition
    Inherits ChemistryModel

End Class
End Namespace
