/*
 * Builds static state on first use of the class: a table that maps procedure names to the types
 * that handle them, and one shared option builder that is configured once. CreateDataAccess passes
 * its connection and options to DataAccessBuilder with the flag set to true. CreateProcedure
 * returns a new catalog lister.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
  internal class DataProvider {
    public static KeyedMap<string, System.Type> ProcedureTypes;
    public static KeyedMap<string, System.Type> ActiveConnection;
    public static EvdeFen.Sql.DbOptionBuilder OptionBuilder;
    public static EvdeFen.Sql.IDataAccess CreateDataAccess(EvdeFen.Sql.IDataConnection a, EvdeFen.Sql.DataAccessOptions c) {
      return SqlNormalization.DataAccessBuilder.BuildDataAccess(a, c, true);}
    /// <summary>
    /// Runs once, before any static member is used, so the table and options are ready for every
    /// caller.
    /// </summary>
    static DataProvider() {
      ProcedureTypes = new KeyedMap<string, System.Type>();
      // Starts as null, so any reader must handle a missing map.
      ActiveConnection = null;
      OptionBuilder = new EvdeFen.Sql.DbOptionBuilder();
      SqlNormalization.DataAccessBuilder.ConfigureOptions(OptionBuilder, true);
      // Keys are stored as fully qualified names in upper case.
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.TESTCONNECTION", typeof(SqlNormalization.WorkspaceCatalogExecutor));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.SELECT", typeof(SqlNormalization.MdxQueryExecutor));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.LISTCATALOGS", typeof(SqlNormalization.WorkspaceCatalogLister));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.LISTVIEWS", typeof(SqlNormalization.FilteredDimensionListingBuilder));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.LISTCUBES", typeof(SqlNormalization.FilteredCubeListingBuilder));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.LISTCOLUMNS", typeof(SqlNormalization.HierarchyRowsetBuilder));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.GETOAUTHACCESSTOKEN", typeof(SqlNormalization.AzureOAuth));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.GETOAUTHAUTHORIZATIONURL", typeof(SqlNormalization.OAuthPrompt));
      ProcedureTypes.Add("MELMETRO.POWERBIXMLAADOOPS.GETADMINCONSENTURL", typeof(SqlNormalization.OAuthGrantDefault));}
    /// <summary>
    /// Builds a new WorkspaceCatalogLister on each call rather than looking one up in
    /// ProcedureTypes.
    /// </summary>
    public static SqlNormalization.CatalogQuery CreateProcedure()
    {SqlNormalization.CatalogQuery a = new SqlNormalization.WorkspaceCatalogLister();
      return a;}}
}
