CREATE ROLE [Market_Client]
GO
