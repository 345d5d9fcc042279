-- A new project database: its relationships (SysSchema), its entity tables and their link tables.
CREATE TABLE SysSchema (ParentTable nvarchar(128), Relationship nvarchar(128), ChildTable nvarchar(128), ChildMap nvarchar(128));
INSERT INTO SysSchema VALUES ('Capability', 'Comprises', 'Capability', 'Capability');
INSERT INTO SysSchema VALUES ('Capability', 'Input', 'Input', 'Information');
INSERT INTO SysSchema VALUES ('Capability', 'Output', 'Output', 'Information');
INSERT INTO SysSchema VALUES ('Capability', 'Satisfies', 'SystemRequirement', 'SystemRequirement');
INSERT INTO SysSchema VALUES ('SystemRequirement', 'Comprises', 'SystemRequirement', 'SystemRequirement');

CREATE TABLE Capability (ID int IDENTITY(1,1) PRIMARY KEY, Number nvarchar(50), Number1 int, Number2 int, Number3 int, Number4 int, Number5 int, Number6 int, Name nvarchar(255), Diagram_Context varbinary(max));
CREATE TABLE SystemRequirement (ID int IDENTITY(1,1) PRIMARY KEY, Number nvarchar(50), Number1 int, Number2 int, Number3 int, Number4 int, Number5 int, Number6 int, Name nvarchar(255));
CREATE TABLE Information (ID int IDENTITY(1,1) PRIMARY KEY, Number nvarchar(50), Number1 int, Number2 int, Number3 int, Number4 int, Number5 int, Number6 int, Name nvarchar(255), chkTrigger bit, chkInterface bit);

CREATE TABLE LinkCapabilityCapability (parentID int, childID int);
CREATE TABLE LinkInformationInput (parentID int, childID int);
CREATE TABLE LinkInformationOutput (parentID int, childID int);
CREATE TABLE LinkCapabilitySystemRequirement (parentID int, childID int);
CREATE TABLE LinkSystemRequirementSystemRequirement (parentID int, childID int);
