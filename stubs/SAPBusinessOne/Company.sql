CREATE TABLE ORDR ("DocEntry" INTEGER PRIMARY KEY, "ObjType" TEXT, "CardCode" TEXT, "Ref2" TEXT, "BPLId" INTEGER, "WddStatus" TEXT, "AtcEntry" INTEGER);
CREATE TABLE OQUT ("DocEntry" INTEGER PRIMARY KEY, "ObjType" TEXT, "CardCode" TEXT, "Ref2" TEXT, "BPLId" INTEGER, "WddStatus" TEXT, "AtcEntry" INTEGER);
CREATE TABLE ODRF ("DocEntry" INTEGER PRIMARY KEY, "ObjType" TEXT, "CardCode" TEXT, "Ref2" TEXT, "BPLId" INTEGER, "WddStatus" TEXT, "AtcEntry" INTEGER);
CREATE TABLE ATC1 ("AbsEntry" INTEGER, "Line" INTEGER, "srcPath" TEXT, "trgtPath" TEXT, "FileName" TEXT, "FileExt" TEXT, PRIMARY KEY ("AbsEntry", "Line"));
