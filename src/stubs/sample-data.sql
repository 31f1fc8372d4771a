-- Stand-in master data: staff, roles, the inventory, vendors, materials, units and settings that the rest of the program would maintain
INSERT IGNORE INTO ProgramPropertyValue VALUES (3,11,1,'2'), (3,12,1,'2'), (3,18,1,'0'), (3,20,1,'1');
INSERT IGNORE INTO staffrole VALUES (2,'Manager',1,1,1), (3,'Clerk',0,0,0);
INSERT IGNORE INTO staffs VALUES (2,2,'Somchai','Jaidee'), (3,3,'Suda','Rakngan');
INSERT IGNORE INTO productlevel VALUES (1,'Main Warehouse',1);
INSERT IGNORE INTO vendorgroup VALUES (1,1,'Fresh Food'), (2,1,'Dry Goods');
INSERT IGNORE INTO vendors VALUES (1,1,1,'Fresh Farm Co.'), (2,1,1,'Sea Catch Ltd.'), (3,2,1,'Rice Mill Co.');
INSERT IGNORE INTO unitlarge VALUES (1,'Kg'), (2,'Box (10 Kg)'), (3,'Bottle'), (4,'Case (12 Bottles)');
INSERT IGNORE INTO unitratio VALUES (1,1,1), (1,2,10), (2,3,1), (2,4,12);
INSERT IGNORE INTO materials VALUES (1,'M001','Chicken Breast',1,1,0), (2,'M002','Fish Sauce',2,1,1), (3,'M003','Cooking Oil',2,2,2);
INSERT IGNORE INTO materialdefaultprice VALUES (1,1,120), (1,2,1150), (2,3,35), (2,4,400), (3,3,55), (3,4,640);
INSERT IGNORE INTO documenttype VALUES (39,'Receive from Order','RO');
