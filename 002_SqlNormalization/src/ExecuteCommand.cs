/*
 * Builds an XML for Analysis Execute request from the listener's attributes, sends it, and keeps
 * the response for later reading. BuildExecuteBody fills one template with three parts: the
 * encoded command statement, a property list, and the optional parameter block from
 * BuildParameters. Execute passes that body to SoapEnvelopeBuilder.ExecuteRequest with a path that
 * selects result rows, and GetResponseText returns what that call gave.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
internal class ExecuteCommand : AuthRequest {
    public override string GetDefaultText() {
      return "";
    }

    public override  void Execute(IDocumentStore listener) {
      
      // The result replaces response, so GetResponseText returns an empty string until Execute has
      // run.
      response = SoapEnvelopeBuilder.ExecuteRequest(listener, BuildExecuteBody(listener), "/Envelope/Body/ExecuteResponse/return/root/row", true);
    }

    private string BuildExecuteBody(IDocumentStore listener) {
      string result;
      string postData;
      // With a properties attribute, each name=value entry becomes its own element. Without one,
      // the else branch writes only Catalog and Format.
      if (!StringHelper.IsNullOrEmpty(listener.GetAttribute("properties"))) {
        string[] propertiesArray = StringHelper.IsKeyMatch(listener.GetAttribute("properties"), true, ';');
        SqlTextBuilder propStr = new SqlTextBuilder();
        bool fndCat = false;
        bool fndFmt = false;
        string s;
        int pos;
        string prop;
        string value;

        foreach(string lit_p in propertiesArray)
        {
          s = lit_p;
          pos = s.IndexOf('=');
          // Entries with no '=', or with '=' as the last character, are skipped, so "Format=" adds
          // nothing. "Catalog=Sales" gives pos 7, prop "Catalog" and value "Sales".
          if(pos > -1 & pos < s.Length - 1)
          {
            prop = StringSlicer.Slice(s, 0, pos);
            value = StringSlicer.Slice(s, pos + 1);
            propStr.Append("           <").Append(StringHelper.XmlEncode( prop) ).Append(">").Append(StringHelper.XmlEncode( value) ).Append("</").Append(StringHelper.XmlEncode( prop) ).Append(">\r\n");
            // The flags record whether the caller already supplied Catalog or Format, so the
            // defaults below are not written a second time.
            if(!fndCat && StringHelper.IsKeyMatch(prop,"Catalog"))
            {
              fndCat = true;
            } else if(!fndFmt && StringHelper.IsKeyMatch(prop,"Format"))
            {
              fndFmt = true;
            }
          }
        }
        // A null catalog attribute yields an empty Catalog element rather than no element.
        if(!fndCat){ propStr.Append(string.Format("           <Catalog>{0}</Catalog>  \r\n", (null != ( listener.GetAttribute("catalog")) ? (StringHelper.XmlEncode( listener.GetAttribute("catalog"))) :"") )); }
        if(!fndFmt){ propStr.Append("           <Format>Tabular</Format>\r\n"); }
        // Placeholders: {0} is the encoded statement, {1} the property elements, and {2} the
        // Parameters block, which is empty when there are no parameters.
        postData = "  <Execute xmlns=\"urn:schemas-microsoft-com:xml-analysis\">  \r\n     <Command>  \r\n        <Statement>\r\n{0}\r\n        </Statement>\r\n     </Command>  \r\n     <Properties>  \r\n        <PropertyList>  \r\n           {1}  \r\n        </PropertyList>  \r\n     </Properties>  \r\n{2}  </Execute>\r\n";
        result = StringHelper.FormatTemplate(postData,  new string[] { StringHelper.XmlEncode( listener.GetAttribute("command_statement")), propStr.ToString(), BuildParameters(listener)}, false );
      }else{
        result = StringHelper.FormatTemplate("  <Execute xmlns=\"urn:schemas-microsoft-com:xml-analysis\">  \r\n     <Command>  \r\n        <Statement>\r\n{0}\r\n        </Statement>\r\n     </Command>  \r\n     <Properties>  \r\n        <PropertyList>  \r\n           <Catalog>{1}</Catalog>  \r\n           <Format>Tabular</Format>\r\n        </PropertyList>  \r\n     </Properties>  \r\n{2}  </Execute>\r\n", new string[] { StringHelper.XmlEncode( listener.GetAttribute("command_statement")), (null != ( listener.GetAttribute("catalog")) ? (StringHelper.XmlEncode( listener.GetAttribute("catalog"))) :""), BuildParameters(listener)}, false );
      }
      return result;
    }

    private string BuildParameters(IDocumentStore listener) {
      string result;
      SqlTextBuilder propStr = new SqlTextBuilder();
      // Only complete name/value pairs are sent. With three paramname values and two paramvalue
      // values, parmCount is 2 and the third name is dropped.
      int parmCount = listener.GetCount("paramname") <  listener.GetCount("paramvalue") ? listener.GetCount("paramname") : listener.GetCount("paramvalue");
      for (int i = 0; i < parmCount; ++i )
      {
        if(i == 0)
        {
          propStr.Append("     <Parameters>\r\n");
        }
        propStr.Append( StringHelper.FormatString("       <Parameter>\r\n         <Name>{0}</Name>\r\n         <Value>{1}</Value>\r\n       </Parameter>\r\n", new string [] { StringHelper.XmlEncode( listener.GetValueAt("paramname", i)) , StringHelper.XmlEncode( listener.GetValueAt("paramvalue", i))})  );
      }
      // The buffer is non-empty only if the loop ran, so zero parameters give an empty string and
      // no empty Parameters element.
      if(propStr.GetLength() > 0)
      {
        propStr.Append("     </Parameters>\r\n");
      }
      result = propStr.ToString();
      return result;
    }

    string response = "";


    public string GetResponseText() {
      return response;
    }
}
}
