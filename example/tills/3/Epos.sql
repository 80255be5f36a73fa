INSERT INTO TerminalConfig VALUES (3, 'Till 3', '127.0.0.3', '127.255.255.255', 0, 1, 0, 0, 1, 1003);
