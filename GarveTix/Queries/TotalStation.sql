SELECT StationID, m_SiteName, m_StationId, m_StationName, dH, dN, dE, X, Y, Z, MinLogTime, MaxLogTime FROM dbo.TotalStationReading
