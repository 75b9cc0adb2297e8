// A scan job's documents are OsaDocuments: one class, TorvalixDocument, serves both names.
global using OsaDocument = Torvalix.BusinessObjects.Documents.TorvalixDocument;
