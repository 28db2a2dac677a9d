''' <summary>
''' Holds the query that reads the single rules row with internalindex 1, which PMNumber uses as its
''' numbering settings.
''' </summary>
Friend Class SQL
    Friend Const RULES = "SELECT * FROM rules WHERE internalindex = 1"
End Class
