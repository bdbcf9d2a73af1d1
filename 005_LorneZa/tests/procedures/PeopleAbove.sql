SELECT PersonID, Name, Score FROM People WHERE Score > @MinScore ORDER BY PersonID;
