CREATE TABLE [UserAccounts] ([UserID] INT NOT NULL PRIMARY KEY, [FirstName] NVARCHAR(50), [Surname] NVARCHAR(50), [EmailAddress] NVARCHAR(255));
CREATE TABLE [SecurityGroupsMembership] ([SecurityGroupID] INT NOT NULL, [UserID] INT NOT NULL);
CREATE TABLE [PasswordListsACL] ([PasswordListID] INT NOT NULL, [SecurityGroupID] INT NULL, [UserID] INT NULL, [Permissions] NCHAR(1) NOT NULL);
CREATE TABLE [AccessRequests] ([PasswordListID] INT NOT NULL, [PasswordList] NVARCHAR(255), [Description] NVARCHAR(255), [PasswordID] INT NOT NULL, [Title] NVARCHAR(255), [Reason] NVARCHAR(4000), [Permissions] NCHAR(1), [SendTo] NVARCHAR(50), [RequestedBy] INT NOT NULL);
