SELECT PersonID, Name, Score FROM People WHERE Name = @Name;
