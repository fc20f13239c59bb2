INSERT INTO Subject (SubjectID, CourseID, Name)
SELECT 110, c.CourseID, 'Unit 10' FROM Course c
WHERE c.Name = 'English I' AND c.Year = 2010
AND NOT EXISTS (SELECT * FROM Subject s WHERE s.SubjectID = 110);

INSERT INTO StudentSubject (StudentID, SubjectID)
SELECT sc.StudentID, 110 FROM StudentCourse sc INNER JOIN Course c ON c.CourseID = sc.CourseID
WHERE c.Name = 'English I' AND c.Year = 2010
AND NOT EXISTS (SELECT * FROM StudentSubject ss WHERE ss.StudentID = sc.StudentID AND ss.SubjectID = 110);

SELECT COUNT(*) FROM StudentSubject WHERE SubjectID = 110;
