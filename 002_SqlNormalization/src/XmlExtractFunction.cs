/*
 * Parses the first argument as XML and selects nodes from its root element with the XPath in the
 * second argument. The inner text of each matched node is collected, and the texts are joined by
 * the third argument, or by a comma when that is absent or empty. A null first argument gives
 * null, and an empty XPath gives the join of an empty list.
 */
using System;
using System.Xml;
using System.IO;

using SqlNormalization;

namespace SqlNormalization
{
  /// <summary>
  /// This is the XML_Extract function to extract the xml data .
  /// </summary>
  
  internal class XmlExtractFunction : ScalarFunctionBase
  {
	public XmlExtractFunction () : base( "XML_EXTRACT", (short) 16, 2, 3 )
	{
	}

	/*
	 * Evaluate returns the inner texts of the nodes selected
	 * by the xpath, joined by the separator.
	 */
	public override object Evaluate (EvdeFen.Sql.FunctionEvaluationContext context ,params object[] args)
	{
		ValidateArguments(args);
		
		if (IsNullValue(args[0]))
		{
			return null; // NULL-safe  	
		}	

		string sInputData= converter.GetValueAsString(args[0], null);
		string sXmlpath = converter.GetValueAsString(args[1], null);
		string sSep = ",";
		// The separator is read only when as many arguments as GetMaxArgs() allows are supplied.
		if( args.Length >= this.GetMaxArgs( ) )
		{   
				string sParamSep = converter.GetValueAsString(args[2], null);
				if(!StringHelper.IsNullOrEmpty(sParamSep))
				{
					sSep = sParamSep;
				}
		}
		
		DataTypeList Out = new DataTypeList();

		if(!StringHelper.IsNullOrEmpty(sXmlpath))
		{
			   try
			   {
					XmlDocument xmlDoc = new XmlDocument();
					using ( StringReader sr = new StringReader(sInputData) ) 
					{
						using ( XmlTextReader xtr = new XmlTextReader( sr ) ) 
						{
							// Turning off namespace handling and the resolver stops external
							// resources from being fetched while the XML is loaded.
							xtr.Namespaces = false;
							xtr.XmlResolver = null;
							xmlDoc.Load( xtr );
						}
					}
				
				    //Avoid XmlResolver, because it can expose security issue
				    xmlDoc.XmlResolver = null;

				    XmlNode x = xmlDoc.DocumentElement;
					XmlNodeList xl = x.SelectNodes(sXmlpath);
					foreach( XmlNode node in xl )
					{
						Out.Add(node.InnerText);
					}
			   }
			   catch ( Exception ex )
			   {
				  // Any parse or XPath failure is raised again as a function error, with the
				  // failing XPath added to the message.
				  throw ErrorFactory.Create( "Function", ErrorFactory.Format("{0}  For xpath = {1}.", new object[] { StringHelper.GetMessage(ex), sXmlpath }), new object[0] );
			   }
		}
				
		DataTypeList ColumnValue = new DataTypeList();
		// The list of texts is placed inside an outer list before it is passed to
		// StringHelper.Concat with the separator.
		ColumnValue.Add(Out);
		return StringHelper.Concat(ColumnValue, sSep, false, false);
	}
  }
}
