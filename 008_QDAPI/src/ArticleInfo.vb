Namespace QDAPI
''' <summary>
''' INTERNAL
''' 
''' Contains the fields that should be returned.
''' </summary>
Public Class ArticleMask
    ''' <summary>
    ''' Every flag starts False, so a new mask returns no field until flags are set one by one or
    ''' ReturnAll is called.
    ''' </summary>
    Public Sub New()

    End Sub
    Public ArticleOrder As Boolean = False
    Public ArticleDescription As Boolean = False
    Public ArticleReference As Boolean = False
    Public ArticleFamily As Boolean = False
    Public ArticleManufacturer As Boolean = False
    Public ArticleUserField As Boolean = False
    Public ArticleQuantity As Boolean = False
    Public ArticleStatus As Boolean = False
    ''' <summary>
    ''' Sets all eight flags. A field added to the class must also be added here and in ReturnNone,
    ''' or the two methods stop being complete.
    ''' </summary>
    Public Sub ReturnAll()
        ArticleOrder = True
        ArticleDescription = True
        ArticleReference = True
        ArticleFamily = True
        ArticleManufacturer = True
        ArticleUserField = True
        ArticleQuantity = True
        ArticleStatus = True
    End Sub
    ''' <summary>
    ''' Clears every flag, which gives the same state as a new mask.
    ''' </summary>
    Public Sub ReturnNone()
        ArticleOrder = False
        ArticleDescription = False
        ArticleReference = False
        ArticleFamily = False
        ArticleManufacturer = False
        ArticleUserField = False
        ArticleQuantity = False
        ArticleStatus = False
    End Sub
End Class
''' <summary>
'''Used to contain information of an article
''' </summary>
Public Class ArticleInfo

    ''' <summary>
    ''' INTERNAL
    ''' 
    ''' Used to act as mask
    ''' </summary>
    Public UseArticleMask As Boolean = False
    ''' <summary>
    ''' INTERNAL
    ''' 
    ''' Used to act as mask
    ''' </summary>
    Public ArticleMaskObject As ArticleMask = Nothing

    ''' <summary>
    ''' Contains the article order
    ''' </summary>
    Public ArticleOrder As Integer = 0

    ''' <summary>
    ''' Contains the article description
    ''' </summary>
    Public ArticleDescription As String = ""

    ''' <summary>
    ''' Contains the article reference
    ''' </summary>
    Public ArticleReference As String = ""

    ''' <summary>
    ''' Contains the article Family
    ''' </summary>
    Public ArticleFamily As String = ""

    ''' <summary>
    ''' Contains the article manufacturer
    ''' </summary>
    Public ArticleManufacturer As String = ""

    ''' <summary>
    ''' Contains the article User-Defined Field
    ''' </summary>
    Public ArticleUserField As String = ""

    '''<summary>
    '''Contains the article Quantity
    ''' </summary>
    Public ArticleQuantity As Double = 1
    ''' <summary>
    '''Contains the article reception Status
    ''' </summary>
    Public ArticleStatus As String = ""


End Class
End Namespace
