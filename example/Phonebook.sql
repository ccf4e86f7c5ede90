INSERT INTO EM_T_SYSTEMCONFIG ([Name], [Value]) VALUES ('UD_DEPARTMENTTREE_FIELDS', 'Department,Title'), ('UD_WEBPB_LANGUAGE', 'en-US');
INSERT INTO EM_T_USERS ([Name], [Phone], [Department], [Title]) VALUES
  ('Ann Baker', '2101', 'Sales', 'Manager'),
  ('Bob Carter', '2102', 'Sales', 'Account manager'),
  ('Cid Diaz', '2201', 'IT', 'Administrator'),
  ('Dana Evans', NULL, 'IT', 'Developer');
