/*
 * Declares the operations a controller offers for driving an external CAD application: connecting,
 * menus, opening, saving and closing files, refreshing or updating tables, listing dependencies,
 * checking the connection and releasing it, plus error number and text.
 */
using EvveDor;

namespace BraneNo
{
	public interface ICaxController
	{
		string HandleOfCaxApp { get; }
		int DocType { get; set; }
		string EsCaxVersion { get; set; }
		int ErrNumber { get; }
		string ErrDesc { get; }

		bool CreateMenu(string menuDef);
		bool ConnectApplication(bool getExistsCaxApp, string caxVersion, string appName, CCaxEventSrcClass caxEventSrc, string workDir);
		bool OpenFile(string filePath);
		bool RefreshTable(string tableNames, string dbFileName);
		bool UpdateTable(string tableNames, string dbFileName);
		bool SaveFile(string filePath);
		bool CloseFile(string filePath);
		void Disconnect();
		void Release();
        string GetDependencies(string filePath);
        bool ConnIsValid();
	}
}
