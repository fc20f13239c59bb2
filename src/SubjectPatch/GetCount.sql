SELECT COUNT(*) FROM Subject s INNER JOIN Course c ON c.CourseID = s.CourseID
WHERE c.Name = 'English I' AND c.Year = 2010
