CREATE TABLE IRC (EcrNo INTEGER, Description TEXT, IPAddress TEXT, BroadcastAddress TEXT, VLan INTEGER, OnLine INTEGER, Platform INTEGER, IsMaster INTEGER, EcrLocation INTEGER, LicenceNo INTEGER);
CREATE TABLE TerminalConfig (EcrNo INTEGER, Description TEXT, IPAddress TEXT, BroadcastAddress TEXT, VLan INTEGER, OnLine INTEGER, Platform INTEGER, IsMaster INTEGER, EcrLocation INTEGER, LicenceNo INTEGER);
CREATE TABLE TrackingMaster (TrackFileName TEXT, IsBackup INTEGER, LocalTrack INTEGER, TimeLastStored TEXT);
