-- Stand-in database of the teacher application, loaded by the SQL Server stand-in at start:
-- the 2010 English I course with its 9 subjects before the patch, and its students.
CREATE TABLE Course (CourseID INTEGER PRIMARY KEY, Name NVARCHAR(100), Year INTEGER);
CREATE TABLE Subject (SubjectID INTEGER PRIMARY KEY, CourseID INTEGER, Name NVARCHAR(100));
CREATE TABLE Student (StudentID INTEGER PRIMARY KEY, Name NVARCHAR(100));
CREATE TABLE StudentCourse (StudentID INTEGER, CourseID INTEGER);
CREATE TABLE StudentSubject (StudentID INTEGER, SubjectID INTEGER);

INSERT INTO Course VALUES (1, 'English I', 2010);
INSERT INTO Course VALUES (2, 'Math 7', 2010);
INSERT INTO Subject VALUES (101, 1, 'Unit 1'), (102, 1, 'Unit 2'), (103, 1, 'Unit 3'), (104, 1, 'Unit 4'),
    (105, 1, 'Unit 5'), (106, 1, 'Unit 6'), (107, 1, 'Unit 7'), (108, 1, 'Unit 8'), (109, 1, 'Unit 9'),
    (201, 2, 'Unit 1'), (202, 2, 'Unit 2');
INSERT INTO Student VALUES (1, 'Anna'), (2, 'Ben'), (3, 'Cara'), (4, 'Dan');
INSERT INTO StudentCourse VALUES (1, 1), (2, 1), (3, 1), (4, 2);
INSERT INTO StudentSubject SELECT sc.StudentID, s.SubjectID FROM StudentCourse sc INNER JOIN Subject s ON s.CourseID = sc.CourseID;
