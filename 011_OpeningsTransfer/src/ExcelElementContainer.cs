using System.Windows.Controls;
using static OpeningsTransfer.Config;
namespace OpeningsTransfer
{
	/// <summary>
	/// Interaction logic for ExcelElementContainer.xaml
	/// </summary>
	public partial class ExcelElementContainer
	
	{
        string tableName;
        
        public IDataConnectionEntry connectionModel;
        public ExcelTableMapModel TableModel;
		
		public ExcelElementContainer(string TableName)
		{
            connectionModel = new IDataConnectionEntry(App.ThisApp.database);
            if(!string.IsNullOrEmpty(TableName)) this.DataContext = connectionModel[TableName];
            
            tableName = TableName;
            
			// The InitializeComponent() call is required for Visual Studio to understand
			// that this method will initialize the objects in your page file,
			// so that you can use the names you gave the objects in the page file.
			InitializeComponent();
		}
		
	}	
}
