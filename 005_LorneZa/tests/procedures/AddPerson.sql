INSERT INTO People (Name, Score) VALUES (@Name, @Score);
