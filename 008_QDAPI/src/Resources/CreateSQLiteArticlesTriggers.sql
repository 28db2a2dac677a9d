-- CreateSQLiteArticlesTriggers.sql: keeps the lower-case copies LReference and LDescription of an
-- article file database in step with Reference and Description (they are indexed and searched).
CREATE TRIGGER IF NOT EXISTS ArticlesLowerOnInsert AFTER INSERT ON Articles
BEGIN
    UPDATE Articles SET LReference = lower(NEW.Reference), LDescription = lower(NEW.Description) WHERE RowID = NEW.RowID;
END
GO
CREATE TRIGGER IF NOT EXISTS ArticlesLowerOnUpdate AFTER UPDATE OF Reference, Description ON Articles
BEGIN
    UPDATE Articles SET LReference = lower(NEW.Reference), LDescription = lower(NEW.Description) WHERE RowID = NEW.RowID;
END
GO
