CREATE TABLE EM_T_SYSTEMCONFIG ([Name] nvarchar(100) NOT NULL PRIMARY KEY, [Value] nvarchar(4000) NULL);
CREATE TABLE EM_T_USERS ([Name] nvarchar(100) NULL, [Phone] nvarchar(50) NULL, [Department] nvarchar(100) NULL, [Title] nvarchar(100) NULL);
CREATE TABLE EM_T_DIRECTORY_TREE ([BranchName] nvarchar(400) NOT NULL, [Priority] int NULL);
