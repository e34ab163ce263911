// The VB ESDm library's classes that this one uses, by their names (its namespace ESDm has the name of the class ESDm).
extern alias vb;
global using NfsWrapper = vb::ESDm.NfsWrapper;
global using DTreeNode = vb::ESDm.DTreeNode;
