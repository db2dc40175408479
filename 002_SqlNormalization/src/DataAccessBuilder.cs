/*
 * Assembles the data-access object for a connection and fills an option builder with this
 * provider's settings. BuildDataAccess stacks objects: each is constructed with the connection and
 * the object built before it, so the last one added is the one returned. ConfigureOptions writes a
 * fixed set of option values into the builder passed in. It adds three authentication settings
 * only when its flag is set.
 */
using SqlNormalization;
using EvdeFen.Sql;

namespace SqlNormalization {
  internal class DataAccessBuilder {
    public static EvdeFen.Sql.IDataAccess BuildDataAccess(EvdeFen.Sql.IDataConnection a, EvdeFen.Sql.DataAccessOptions c, bool e) {
      // This is the innermost object. Every later step receives the current object as its second
      // argument, so the order of these lines sets the order of the layers.
      EvdeFen.Sql.IDataAccess f = new SqlNormalization.RsbConnection(a, null);
      f = new SqlNormalization.ScriptedDataAccess(a, f);
      EvdeFen.Sql.IDataAccess g;
      // The comparison is by reference on the options object, so only the EnhancedQuery instance
      // itself adds the ExecModel layer. h holds the negated result, hence the !h tests.
      bool h = !((object)c == (object)EvdeFen.Sql.DataAccessOptions.EnhancedQuery);
      if (!h) {f = new SqlNormalization.ExecModel(a, f);}
      h = !e;
      // With e true, the retry layer is added last and so becomes the outermost object returned.
      if (!h) {f = new SqlNormalization.RetryingDataAccess(a, f);}
      g = f; return g;
    }
    public static void ConfigureOptions(EvdeFen.Sql.DbOptionBuilder a, bool c) {
      EvdeFen.Sql.DbOptionBuilder g = a;
      int h = 136;
      // These nine names are stored under the option whose value is 136. g refers to the same
      // builder as a.
      string[] e = new string[9];
      e[0] = "AVG";
      e[1] = "COUNT";
      e[2] = "DISTINCT";
      e[3] = "COUNT_DISTINCT";
      e[4] = "MIN";
      e[5] = "MAX";
      e[6] = "SUM";
      e[7] = "EXPR";
      e[8] = "CASE";
      g.Config((EvdeFen.Sql.DbOptions)h, e);
      a.Config(EvdeFen.Sql.DbOptions.NormalizationOptions, EvdeFen.Sql.NormalizationOption.AddToDefaultNormalizations("ResolveObjectNames,ReplaceCaseWithNotIn"));
      a.Config(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, "WithPrecedence");
      a.Config(EvdeFen.Sql.DbOptions.ADOOpsTableAliasAsPrefix, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.SourceResolvesAliases, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.SQLCapabilityCriteria, SqlNormalization.QueryEvaluator.NoFormulaCapability);
      a.Config(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.QueryPassthroughAlternativeName, "UseMDX");
      a.Config(EvdeFen.Sql.DbOptions.QueryEvaluation, typeof(SqlNormalization.XmlaQueryValidator));
      a.Config(EvdeFen.Sql.DbOptions.SupportsAccessMultipleIdSelect, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.ExpandAsteriskColumn, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.SupportSchemaOnlyQuery, (object)true);
      EvdeFen.Sql.DbOptionBuilder k = a;
      int l = 38;
      // Each entry pairs a name with a column name in the form Name=COLUMN. k is again the same
      // builder as a.
      e = new string[6];
      e[0] = "OLAPType=OLAPType";
      e[1] = "Dimension=DIMENSION_NAME";
      e[2] = "Heirarchy=HIERARCHY_NAME";
      e[3] = "DisplayFolder=DISPLAY_FOLDER";
      e[4] = "MeasureExpression=EXPRESSION";
      e[5] = "MeasureGroupName=MEASUREGROUP_NAME";
      k.Config((EvdeFen.Sql.DbOptions)l, e);
      bool f = !c;
      // This block runs only when c is true.
      if (!f) {
      a.Config(EvdeFen.Sql.DbOptions.HasEmbeddedOAuthToken, (object)true);
      a.Config(EvdeFen.Sql.DbOptions.UseOAuth, "*");
      a.Config(EvdeFen.Sql.DbOptions.XAuthProperties, "User,Password");
      }
    }
  }
}
