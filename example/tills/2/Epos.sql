INSERT INTO TerminalConfig VALUES (2, 'Till 2', '127.0.0.2', '127.255.255.255', 0, 1, 0, 0, 1, 1002);
