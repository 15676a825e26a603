' AutoCAD searches only the classes named here for commands, so the program's version
' (DWG_seperate2014) is the one whose commands register; DWG_seperate_space repeats their names.
<Assembly: Autodesk.AutoCAD.Runtime.CommandClass(GetType(DWG_seperate2014.C_test))>
<Assembly: Autodesk.AutoCAD.Runtime.CommandClass(GetType(DWG_seperate2014.vallatro_Form1))>
