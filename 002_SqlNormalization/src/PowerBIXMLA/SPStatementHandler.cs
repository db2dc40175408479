/*
 * Runs a stored-procedure statement: it works out the procedure's table, loads and caches that
 * procedure's parameter metadata, binds the caller's query parameters to it, and can rewrite SP or
 * EXEC text into a CALL statement. Execution goes through data access, except for the names in
 * InternalProcedures, which run a local ".rsb" script instead. Lazily filled state is shared
 * across calls: the table, the validated flag, the internal-procedure state and the four metadata
 * fields bxa, J, x and F, which it() fills together. iB runs iP before executing, and it() always
 * runs S before it loads metadata. lGo adapts the lookup and binding to statements that carry an
 * EXEC part.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization.PowerBIXMLA{
internal class lGS : lrw{
    /// <summary>
    /// Procedure parameter metadata after overload selection, with any "*" entry of type 1 removed.
    /// </summary>
    protected internal lvY bxa;
    /// <summary>
    /// Subset of bxa whose parameter type is 1, 2 or 4, the same types IsInputParameter accepts,
    /// kept in metadata order.
    /// </summary>
    protected internal lvY J;
    /// <summary>
    /// Metadata entries actually bound by the statement; entry i pairs with expression i in F.
    /// </summary>
    protected internal lvY x;
    /// <summary>
    /// Statement expressions bound to x, index-aligned with it; JN and a() rely on this alignment.
    /// </summary>
    protected internal lDT<SqlValueExpression> F;
    private SqlTable procedureTable;
    private bool validated;
    /// <summary>
    /// Set when the metadata held a "*" entry of type 1, which is then dropped from bxa.
    /// </summary>
    protected internal bool X;
    /// <summary>
    /// -1 means not yet computed; GetInternalProcedureState caches 0 for an internal procedure and
    /// 1 otherwise.
    /// </summary>
    private int internalProcedureState = - 1;
    public lGS() : base(){
        validated = false;
    }
    /// <summary>
    /// The four accessors share one lazy load: the first that finds its field null calls it(),
    /// which fills bxa, J, x and F in one pass.
    /// </summary>
    public lvY q(){
        if (bxa == null){
            it();
        }
        return bxa;
    }
    public lvY R(){
        if (J == null){
            it();
        }
        return J;
    }
    public lvY k(){
        if (x == null){
            it();
        }
        return x;
    }
    public lDT<SqlValueExpression> D(){
        if (F == null){
            it();
        }
        return F;
    }
    /// <summary>
    /// Binds parameters through iP before anything runs, then executes either the internal script
    /// or the query through data access.
    /// </summary>
    public override IResultSet iB(){
        iP();
        IResultSet resultSet;
        if (0 == GetInternalProcedureState()){
            resultSet = ExecuteInternalProcedure();
        }
         else{
            IDataAccess dataAccess = p();
            // The prepared query is built only once and reused on later executions until btz or
            // base.F is cleared.
            if (btz == null || base.F == null){
                SQLQuery query = new SQLQuery(o,I(),null,null);
                btz = VV(dataAccess,query);
                if (btz is HB){
                    ((HB)(btz)).p(this);
                }
            }
            // The settings map may be absent, so an empty one is installed before the two entries
            // are added.
            Xmm<string,object> settings = btz.GetQuery().GetSettings();
            btz.GetQuery().SetSettings((settings == null)?new Xmm<string,object>():settings);
            // The resolved procedure table and the metadata source travel to the data access layer
            // as the "SpName" and "DataMetadata" settings.
            btz.GetQuery().GetSettings().j("SpName",iu());
            btz.GetQuery().GetSettings().j("DataMetadata",base.k());
            resultSet = dataAccess.ExecuteQuery(btz,M,O());
            // A null result set from data access is treated as an unknown procedure.
            if (resultSet == null){
                throw oI.C(ErrorSource.STMT,"The \"{0}\" Stored Procedure is not found.",o.GetOriginal());
            }
        }
        // After a create-schema procedure runs, al() is called; a failure there is only logged at
        // level 3, so the result set is still returned.
        if (IsCreateSchemaProcedure()){
            try{
                al();
            }
             catch (Exception e){
                btx.FQ(3,AG.nq,"Resetting cache in CREATE SCHEMA procedure is failed. Error: " + mc.ui(e));
            }
        }
        return resultSet;
    }
    /// <summary>
    /// Adds a check on top of the base one: when buh is set, the call is rejected unless
    /// btx.Nb(oo.Y) holds.
    /// </summary>
    public override void JA(){
        base.JA();
        if (buh && !btx.Nb(oo.Y)){
            throw this.j("SpStatement","EXECUTE");
        }
    }
    /// <summary>
    /// Prepares the statement. It may rebuild it as a CALL, then validates it, and finally renames
    /// the bound CALL arguments to their metadata names with an "@" prefix.
    /// </summary>
    public override void JN(){
        if (IsQueryPassthrough()){
            return ;
        }
        SqlCallSPStatement callableStatement = null;
        // The SP rebuild takes argument values from the QueryParameter names in M. The EXEC
        // rebuild uses the columns of the parsed EXEC statement. Both place values in metadata
        // order.
        if (btx.GF(DbOptions.RebuildSPIntoCall,false) && o.GetStatementType() == StatementType.SP){
            callableStatement = q(btx.b(),iu(),this.q(),M);
        }
         else if (btx.GF(DbOptions.RebuildExecIntoCall,false) && o.GetStatementType() == StatementType.EXEC){
            callableStatement = R(btx.b(),iu(),this.q(),o.GetExec());
        }
        if (callableStatement != null){
            // The parser is replaced by one holding the CALL statement, and an existing prepared
            // query is pointed at it so both see the same text.
            o = new SqlParser(o.GetOriginal(),callableStatement,StatementType.CALL);
            if (btz != null){
                btz.GetQuery().SetQuery(o);
            }
        }
        S();
        EvdeFen.Sql.SqlStatement stmt = o.GetStatement();
        if (stmt is SqlCallSPStatement){
            lvY paramInfos = this.k();
            lDT<SqlValueExpression> sqlParamExprs = this.D();
            SqlCollection<SqlValueExpression> sqlExprs = o.GetStatement().GetParameterList();
            // Each argument found in F is replaced by a clone named after the x entry at the same
            // index. For example, if F[0] is the argument at position 2 and x[0] is named "id",
            // position 2 becomes a clone named "@id". A name that already starts with "@" is used
            // as is.
            for (int i = 0 ; i < sqlExprs.Size() ; i++){
                SqlValueExpression sqlExpr = sqlExprs.Get(i);
                int sqlExprIndex = sqlParamExprs.IndexOf(sqlExpr);
                if (sqlExprIndex > - 1){
                    string paramInfoName = paramInfos.R(sqlExprIndex);
                    if (paramInfoName.StartsWith("@")){
                        sqlExprs.Set(i,sqlExpr.Clone(paramInfoName));
                    }
                     else{
                        sqlExprs.Set(i,sqlExpr.Clone("@" + paramInfoName));
                    }
                }
            }
        }
    }
    /// <summary>
    /// Internal procedures report 0 here without consulting the base class.
    /// </summary>
    public override int JQ(){
        if (0 == GetInternalProcedureState()){
            return 0;
        }
        return base.JQ();
    }
    /// <summary>
    /// Runs its checks at most once per instance: validated is set in finally, so even a failed
    /// check is not repeated on later calls.
    /// </summary>
    protected internal void S(){
        if (validated){
            return ;
        }
        try{
            if (IsQueryPassthrough()){
                return ;
            }
            // Enabled by DbOptions.ValidateStoredProcedure, whose default comes from the
            // "ValidateStoredProcedureParameters" setting.
            if (btx.GF(DbOptions.ValidateStoredProcedure,btx.WA("ValidateStoredProcedureParameters",false))){
                // If metadata has already loaded with at least one entry, the procedure is taken
                // to exist and no lookup is made.
                if (bxa == null || bxa.g() <= 0){
                    EvdeFen.Sql.SqlTable table = iu();
                    bool tableFound = false;
                    try{
                        // When lXD.f accepts the name, a local "<name>.rsb" file counts as the
                        // procedure; otherwise the procedure list for catalog, schema and name
                        // must be non-empty.
                        if (lXD.f(table.GetName()) && new lEG(btx,null).E(table.GetName() + ".rsb") != null){
                            tableFound = true;
                        }
                         else{
                            lAG<SpInfo> procedures = btx.S(table.GetCatalog(),table.GetSchema(),table.GetName(),true);
                            tableFound = procedures != null && procedures.g() > 0;
                        }
                    }
                     catch (Exception){
                    }
                    if (!tableFound){
                        throw oI.C(ErrorSource.STMT,"The procedure '{0}' does not exist.",table.GetName());
                    }
                }
            }
        }
         finally{
            validated = true;
        }
    }
    /// <summary>
    /// Cached after the first call, so later changes to o do not change the resolved table.
    /// </summary>
    protected internal virtual EvdeFen.Sql.SqlTable iu(){
        if (procedureTable != null){
            return procedureTable;
        }
        SqlTable newTable;
        // A parsed callable statement supplies its own table. Otherwise the table is parsed from
        // the raw statement text, either as an identifier path (UseStoredProcedureIdentifiers) or
        // as catalog, schema and name.
        if (o.GetCallable() != null){
            newTable = o.GetStatement().GetTable();
        }
         else{
            string original = o.GetOriginal();
            try{
                if (btx.NO(DbOptions.UseStoredProcedureIdentifiers)){
                    lDT<string> idPath = loA.E(new SqlTokenizer(original));
                    newTable = loA.q(idPath);
                }
                 else{
                    SqlTable table = loA.Y(new SqlTokenizer(original));
                    newTable = SqlTable.CreateBuilder(table.GetCatalog(),table.GetSchema(),table.GetName()).Build();
                }
            }
             catch (Exception){
                // If parsing throws, the whole original text becomes the table name.
                newTable = SqlTable.CreateBuilder(original).Build();
            }
        }
        return procedureTable = newTable;
    }
    /// <summary>
    /// Maps each query parameter in M to a metadata name before execution and, when asked, checks
    /// that the name exists; H then applies M to the statement.
    /// </summary>
    protected internal virtual void iP(){
        if (IsQueryPassthrough()){
            return ;
        }
        SqlStatement stmt = o.GetStatement();
        if (M != null){
            bool checkSql = btx.WA("ValidateStoredProcedureParameters",false);
            for (int j = 0 ; j < M.Size() ; j++){
                EvdeFen.Sql.QueryParameter param = M.Get(j);
                // A null slot is reported by its index j.
                if (param == null){
                    throw oI.C(ErrorSource.STMT,"Unable to bind the parameter: {0}.",j);
                }
                string name = param.GetName();
                EvdeFen.Sql.SpParameterInfo info;
                // A name starting with "?" is resolved against the bound list x through j with
                // offset 1. Any other name is resolved through the statement's own parameter
                // expressions via a(), and only when a statement exists.
                if (name != null && name.StartsWith("?")){
                    info = this.j(name,1);
                }
                 else if (stmt != null){
                    info = this.a(name,0);
                }
                 else{
                    info = null;
                }
                if (info != null){
                    param.SetName(info.GetParameterName());
                }
                // The check strips a "#" suffix and passes offset 1 when the name starts with "@".
                // For example, "@id#2" becomes "@id" and is looked up in bxa with offset 1.
                if (checkSql){
                    name = param.GetName();
                    if (name != null){
                        int pos = name.IndexOf("#");
                        if (pos > - 1){
                            name = name.Substring(0,pos);
                        }
                        int len = 0;
                        if (name.StartsWith("@")){
                            len = 1;
                        }
                        if (g(name,len) == null){
                            throw oI.C(ErrorSource.STMT,"The parameter '{0}' does not exist.",name);
                        }
                    }
                }
            }
            // H runs only when a parsed statement exists, and only when M is non-null.
            if (o.GetStatement() != null){
                H(o,M,btx.GM());
            }
        }
    }
    /// <summary>
    /// Returns the first entry in the full metadata list bxa whose name matches under mc.f, with
    /// offset 0 on the metadata side; returns null when none matches.
    /// </summary>
    protected internal EvdeFen.Sql.SpParameterInfo g(string name,int offset){
        lvY allParameters = this.q();
        for (int i = 0 ; i < allParameters.g() ; i++){
            EvdeFen.Sql.SpParameterInfo info = allParameters.n(i);
            if (mc.f(info.GetParameterName(),0,name,offset)){
                return info;
            }
        }
        return null;
    }
    /// <summary>
    /// Finds the expression in F whose parameter name matches (offset 1 on the expression side) and
    /// returns the x entry at the same index, or null if x is shorter.
    /// </summary>
    protected internal EvdeFen.Sql.SpParameterInfo a(string name,int offset){
        lDT<SqlValueExpression> parameterExpressions = this.D();
        for (int i = 0 ; i < parameterExpressions.rM() ; i++){
            SqlValueExpression expression = parameterExpressions.eV(i);
            if (mc.f(expression.GetParameterName(),1,name,offset)){
                lvY inputParams = this.k();
                if (i < inputParams.g()){
                    return inputParams.n(i);
                }
            }
        }
        return null;
    }
    /// <summary>
    /// Same search as g, but over the bound list x rather than all metadata.
    /// </summary>
    protected internal EvdeFen.Sql.SpParameterInfo j(string name,int offset){
        lvY allParameters = this.k();
        for (int i = 0 ; i < allParameters.g() ; i++){
            EvdeFen.Sql.SpParameterInfo info = allParameters.n(i);
            if (mc.f(info.GetParameterName(),0,name,offset)){
                return info;
            }
        }
        return null;
    }
    /// <summary>
    /// The option holds procedure names, possibly ending in ".rsb"; the resolved table name is
    /// compared with each name after that suffix is removed.
    /// </summary>
    private bool IsCreateSchemaProcedure(){
        string[] procNames = (string[])bty.GetDbOption(DbOptions.CreateSchemaProcedures);
        if (procNames != null){
            EvdeFen.Sql.SqlTable table = iu();
            if (table != null && table.GetName() != null){
                for (int i = 0 ; i < procNames.Length ; i++){
                    if (mc.rI(table.GetName(),StripRsbExtension(procNames[i]))){
                        return true;
                    }
                }
            }
        }
        return false;
    }
    /// <summary>
    /// Computed once. For example, a table named "sys_activatelicense" matches an entry of
    /// InternalProcedures under mc.rI, giving 0; any other name gives 1.
    /// </summary>
    private int GetInternalProcedureState(){
        if (- 1 == internalProcedureState){
            internalProcedureState = 1;
            EvdeFen.Sql.SqlTable table = iu();
            if (table != null){
                foreach (string s2 in InternalProcedures){
                    if (mc.rI(s2,table.GetName())){
                        internalProcedureState = 0;
                    }
                }
            }
        }
        return internalProcedureState;
    }
    /// <summary>
    /// Loads "&lt;name&gt;.rsb" through lEG and runs it with the bound parameters. The result set
    /// it returns has no columns and no rows.
    /// </summary>
    private IResultSet ExecuteInternalProcedure(){
        EvdeFen.Sql.SqlTable table = iu();
        lEG connection = new lEG(btx,null);
        lUS file = connection.a(table.GetName() + ".rsb",lEG.q);
        if (file == null){
            throw oI.C(ErrorSource.STMT,"The procedure '{0}' does not exist.",table.GetName());
        }
        UlH paramMap = new UlH();
        if (M != null){
            int size = M.Size();
            for (int i = 0 ; i < size ; i++){
                EvdeFen.Sql.QueryParameter param = M.Get(i);
                // Script parameters are keyed by lowercased name, and each value is passed as a
                // string.
                paramMap.S(param.GetName().ToLower(),param.GetValueAsString());
            }
        }
        lUp stream = new lUp();
        XoG output = connection.g(lEo.w(table.GetName(),paramMap),stream);
        connection.j(output,file);
        IResultSet rs = new lEk(btx,null).R(new EvdeFen.Sql.ColumnInfo[0],new Ulv<UlA>()).L();
        return rs;
    }
    /// <summary>
    /// Loads metadata and pairs statement arguments with it. S runs first, so a missing procedure
    /// fails before the metadata request is made.
    /// </summary>
    protected internal virtual void it(){
        S();
        if (bxa == null){
            // In pass-through mode, x is built from the prepared statement's parameters, numbered
            // from 1 in order; bxa, J and F are left empty.
            if (IsQueryPassthrough()){
                x = new lvY();
                int paramOrder = 1;
                EvdeFen.Sql.PreparedParameterInfo[] preps = g().GetParameters();
                for (int i = 0 ; i < preps.Length ; i++){
                    EvdeFen.Sql.PreparedParameterInfo prep = preps[i];
                    EvdeFen.Sql.SpParameterInfo info = new EvdeFen.Sql.SpParameterInfo(paramOrder++,prep.Name,"","","",prep.Name,prep.Mode,prep.Type,prep.Size,prep.Precision,prep.Scale,prep.IsNullable,false,null,null,null);
                    x.m(info);
                }
                bxa = new lvY();
                J = new lvY();
                F = new lDT<SqlValueExpression>();
            }
             else{
                try{
                    EvdeFen.Sql.SqlTable table = iu();
                    string catalogName = table.GetCatalog();
                    string schemaName = table.GetSchema();
                    string tableName = table.GetName();
                    // The metadata request uses the resolved catalog, schema and name; any failure
                    // in this block is rethrown through DD.p.
                    bxa = new lvY(base.k().GetProcedureParameterMetadata(catalogName,schemaName,tableName));
                    bxa = SelectOverload(bxa);
                    J = new lvY();
                    if (bxa != null){
                        EvdeFen.Sql.SpParameterInfo[] infos = bxa.X();
                        for (int i = 0 ; i < infos.Length ; i++){
                            EvdeFen.Sql.SpParameterInfo info = infos[i];
                            if ("*".Equals(info.GetParameterName()) && info.GetParamType() == 1){
                                X = true;
                                bxa.S(info);
                            }
                             else if (info.GetParamType() == 1 || info.GetParamType() == 4 || info.GetParamType() == 2){
                                J.m(info);
                            }
                        }
                    }
                }
                 catch (Exception e){
                    throw DD.p(e,ErrorSource.STMT);
                }
                // EXEC statements skip argument matching: x becomes the same list object as J, and
                // F is left empty.
                if (o != null && o.GetStatement() != null && o.GetStatementType() != StatementType.EXEC){
                    int size = J.g();
                    SqlCollection<SqlValueExpression> sqlExpressions = o.GetStatement().GetParameterList();
                    x = new lvY();
                    F = new lDT<SqlValueExpression>(size);
                    bool hasStatementParams = false;
                    // An empty argument list, or any anonymous argument, means arguments are
                    // matched by position; otherwise they are matched by name.
                    if (sqlExpressions.Count == 0){
                        hasStatementParams = true;
                    }
                     else{
                        for (int i = 0 ; i < sqlExpressions.Count ; i++){
                            SqlValueExpression sqlParam = sqlExpressions.Get(i);
                            if (sqlParam.IsAnonymousParameter()){
                                hasStatementParams = true;
                                break;
                            }
                        }
                    }
                    if (hasStatementParams){
                        // Positional: the argument at position i pairs with J[i], and
                        // non-parameter arguments are skipped without shifting positions. Example:
                        // J has 3 entries and the statement is (?, 5). Position 0 binds J[0], the
                        // literal is skipped, and J[2] then throws if it is required and has no
                        // "default" extra info.
                        for (int i = 0 ; i < size ; i++){
                            if (i < sqlExpressions.Size()){
                                SqlValueExpression sqlParam = sqlExpressions.Get(i);
                                if (sqlParam == null || !sqlParam.IsParameter()){
                                    continue;
                                }
                                EvdeFen.Sql.SpParameterInfo pParam = J.n(i);
                                x.m(pParam);
                                F.Add(sqlParam);
                            }
                             else{
                                EvdeFen.Sql.SpParameterInfo pParam = J.n(i);
                                if (pParam.GetIsRequired() && pParam.GetExtraInfo("default") == null){
                                    throw oI.C(ErrorSource.STMT,"The number of parameters specified does not match the number of required parameters to execute this procedure.");
                                }
                            }
                        }
                    }
                     else{
                        // Named: each parameter argument is looked up in bxa with offset 1. An
                        // unknown name throws; a match whose type is not 1, 2 or 4 is silently
                        // left unbound.
                        for (int i = 0 ; i < sqlExpressions.Count ; i++){
                            SqlValueExpression sqlParam = sqlExpressions.Get(i);
                            if (sqlParam == null || !sqlParam.IsParameter()){
                                continue;
                            }
                            EvdeFen.Sql.SpParameterInfo pParam = g(sqlParam.GetParameterName(),1);
                            if (pParam == null){
                                throw oI.C(ErrorSource.STMT,"Unable to bind the parameter: {0}.",sqlParam.GetParameterName());
                            }
                            switch (pParam.GetParamType()){
                                case 1:
                                case 2:
                                case 4:
                                    x.m(pParam);
                                    F.Add(sqlParam);
                                    break;
                            }
                        }
                    }
                }
                 else{
                    x = J;
                    F = new lDT<SqlValueExpression>();
                }
            }
        }
    }
    /// <summary>
    /// Pass-through needs both the DbOptions flag and the "QueryPassthrough" setting to be true.
    /// </summary>
    private bool IsQueryPassthrough(){
        return btx.GF(DbOptions.AllowQueryPassThroughForSP,false) && btx.WA("QueryPassthrough",false);
    }
    /// <summary>
    /// Splits the metadata into groups of consecutive rows with the same specific name; rows of
    /// type 0, 5 or 6 are left out of a group's entries.
    /// </summary>
    private lvY SelectOverload(lvY origLvY){
        lDT<EvdeFen.Sql.SpParameterInfo> infos = origLvY.O();
        lDT<lDT<EvdeFen.Sql.SpParameterInfo>> newInfos = new lDT<lDT<EvdeFen.Sql.SpParameterInfo>>();
        lDT<EvdeFen.Sql.SpParameterInfo> curProc = null;
        string curName = null;
        for (int i = 0 ; i < infos.rM() ; i++){
            EvdeFen.Sql.SpParameterInfo info = infos.eV(i);
            bool paramType = info.GetParamType() == 0 || info.GetParamType() == 5 || info.GetParamType() == 6;
            // i <= 0 always opens the first group; after that, a new group starts whenever the
            // specific name changes under mc.rI.
            if (i <= 0 || !mc.rI(curName,info.GetSpecificName())){
                curName = info.GetSpecificName();
                curProc = new lDT<EvdeFen.Sql.SpParameterInfo>(infos.rM());
                if (!paramType){
                    curProc.Add(info);
                }
                newInfos.Add(curProc);
            }
             else if (!paramType){
                curProc.Add(info);
            }
        }
        lvY lvy;
        // With several overloads, the first group whose size equals the statement's argument count
        // wins. For example, groups of sizes 2 and 3 with three arguments select the second group.
        // If no group fits, an error is thrown.
        if (newInfos.rM() > 1){
            SqlCollection<SqlValueExpression> stmtParams = o.GetStatement().GetParameterList();
            for (int i = 0 ; i < newInfos.rM() ; i++){
                lDT<EvdeFen.Sql.SpParameterInfo> proc = newInfos.eV(i);
                if (stmtParams.Size() == proc.rM()){
                    lvy = new lvY(proc.D());
                    return lvy;
                }
            }
            throw oI.C(EvdeFen.Sql.ErrorSource.STMT,"The number of parameters specified does not match the number of required parameters to execute this procedure.");
        }
        // A single group returns the original list unchanged, including any rows of type 0, 5 or
        // 6.
        lvy = origLvY;
        return lvy;
    }
    /// <summary>
    /// A name ending in ".rsb" (per mc.X) loses its last 4 characters; for example, "init.rsb"
    /// becomes "init".
    /// </summary>
    private static string StripRsbExtension(string input){
        if (mc.X(input,".rsb",true)){
            return UlZ.p(input,0,input.Length - 4);
        }
         else{
            return input;
        }
    }
    /// <summary>
    /// Builds a CALL from QueryParameter names. Each name maps, lowercased, to an expression made
    /// from that name; a null collection yields an empty map, so every input becomes NULL.
    /// </summary>
    public static SqlCallSPStatement q(EvdeFen.Sql.Dialect dialect,EvdeFen.Sql.SqlTable table,lvY infos,EvdeFen.Sql.QueryParameterCollection parameters){
        Xmm<string,SqlValueExpression> remainingParams = new Xmm<string,SqlValueExpression>();
        if (parameters != null)
        foreach (EvdeFen.Sql.QueryParameter p in parameters){
            if (p == null){
                continue;
            }
            string paramName = p.GetName();
            remainingParams.j(paramName.ToLower(),new SqlValueExpression(paramName));
        }
        return BuildCallStatement(dialect,table,infos,remainingParams);
    }
    /// <summary>
    /// Chooses positional mode when the EXEC has no columns or its first column name satisfies
    /// mc.PR. In named mode, every column must fail mc.PR, or the statement is rejected.
    /// </summary>
    public static SqlCallSPStatement R(EvdeFen.Sql.Dialect dialect,EvdeFen.Sql.SqlTable table,lvY infos,EvdeFen.Sql.SqlExecStatement execStatement){
        SqlCollection<SqlColumn> columns = execStatement.GetColumns();
        bool positionalParams = false;
        if (columns.Size() == 0){
            positionalParams = true;
        }
         else{
            SqlGeneralColumn firstCol = (SqlGeneralColumn)(columns.Get(0));
            positionalParams = mc.PR(firstCol.GetColumnName());
        }
        if (positionalParams){
            return BuildPositionalCallStatement(dialect,table,infos,columns);
        }
         else{
            Xmm<string,SqlValueExpression> remainingParams = new Xmm<string,SqlValueExpression>();
            foreach (SqlColumn execParam in columns){
                if (mc.PR(execParam.GetColumnName())){
                    throw oI.C(ErrorSource.STMT,"Error converting EXEC query to CALL syntax: {0}","Cannot mix named and positional EXEC parameters");
                }
                // Named EXEC keys are lowercased with one leading "@" removed, so "@Id" and "id"
                // give the same key.
                string paramName = execParam.GetColumnName().ToLower();
                if (paramName.StartsWith("@")){
                    paramName = UlZ.D(paramName,1);
                }
                SqlValueExpression paramValue = (SqlValueExpression)(execParam.GetValueExpr());
                remainingParams.j(paramName,paramValue);
            }
            return BuildCallStatement(dialect,table,infos,remainingParams);
        }
    }
    /// <summary>
    /// Emits one argument per input parameter, in metadata order. The value is taken from the map
    /// by lowercased metadata name, and NULL is used when the name is absent. Map entries with no
    /// matching metadata name are dropped. Example: inputs a and c with map {c: x} give (NULL, x).
    /// </summary>
    private static SqlCallSPStatement BuildCallStatement(EvdeFen.Sql.Dialect dialect,EvdeFen.Sql.SqlTable table,lvY infos,Xmm<string,SqlValueExpression> paramMap){
        SqlCallSPStatement callableStatement = new SqlCallSPStatement(dialect);
        callableStatement.SetTable(table);
        callableStatement.SetTableName(table.GetName());
        EvdeFen.Sql.SqlCollection<SqlValueExpression> newStmtParameters = new EvdeFen.Sql.SqlCollection<SqlValueExpression>();
        for (int i = 0 ; i < infos.g() ; i++){
            if (!IsInputParameter(infos.C(i))){
                continue;
            }
            string infoName = infos.R(i);
            string infoNameLower = infoName.ToLower();
            if (paramMap.ContainsKey(infoNameLower)){
                newStmtParameters.Add(paramMap.X(infoNameLower));
            }
             else{
                newStmtParameters.Add(new SqlValueExpression(EvdeFen.Sql.SqlValue.GetNullValueInstance()));
            }
        }
        callableStatement.SetParameterList(newStmtParameters);
        return callableStatement;
    }
    /// <summary>
    /// Takes as many EXEC values, in order, as there are input parameters; extra values are ignored
    /// and missing ones become NULL. Example: 3 inputs and one value v give (v, NULL, NULL).
    /// </summary>
    private static SqlCallSPStatement BuildPositionalCallStatement(EvdeFen.Sql.Dialect dialect,EvdeFen.Sql.SqlTable table,lvY infos,SqlCollection<SqlColumn> execStatementParameters){
        SqlCallSPStatement callableStatement = new SqlCallSPStatement(dialect);
        callableStatement.SetTable(table);
        callableStatement.SetTableName(table.GetName());
        int execParamsCount = 0;
        for (int i = 0 ; i < infos.g() ; i++){
            if (IsInputParameter(infos.C(i))){
                execParamsCount++;
            }
        }
        EvdeFen.Sql.SqlCollection<SqlValueExpression> newStmtParameters = new EvdeFen.Sql.SqlCollection<SqlValueExpression>();
        foreach (SqlColumn execParam in execStatementParameters){
            if (execParamsCount == 0){
                break;
            }
            execParamsCount--;
            // Only the values actually taken are checked, so a named column beyond the input count
            // is never inspected.
            if (!mc.PR(execParam.GetColumnName())){
                throw oI.C(ErrorSource.STMT,"Error converting EXEC query to CALL syntax: {0}","Cannot mix named and positional EXEC parameters");
            }
            SqlValueExpression paramValue = (SqlValueExpression)(execParam.GetValueExpr());
            newStmtParameters.Add(paramValue);
        }
        while (execParamsCount > 0){
            newStmtParameters.Add(new SqlValueExpression(EvdeFen.Sql.SqlValue.GetNullValueInstance()));
            execParamsCount--;
        }
        callableStatement.SetParameterList(newStmtParameters);
        return callableStatement;
    }
    /// <summary>
    /// Types 1, 2 and 4 count as arguments; the same set fills J and is accepted in named binding.
    /// </summary>
    private static bool IsInputParameter(EvdeFen.Sql.SpParameterInfo info){
        return 1 == info.GetParamType() || 4 == info.GetParamType() || 2 == info.GetParamType();
    }
    /// <summary>
    /// Names compared with mc.rI in GetInternalProcedureState; a match is executed by
    /// ExecuteInternalProcedure rather than sent to data access.
    /// </summary>
    private static string[] InternalProcedures = new string[]{"sys_installtriallicense","sys_activatelicense"};
}
/// <summary>
/// Variant for statements carrying an EXEC part: the table comes from the EXEC, binding of M is
/// left to H alone, and named EXEC columns are matched against metadata.
/// </summary>
internal sealed class lGo : lGS{
    protected internal override EvdeFen.Sql.SqlTable iu(){
        // With no EXEC part, the base resolution and its cache apply.
        if (o.GetExec() == null){
            return base.iu();
        }
        return o.GetExec().GetTable();
    }
    /// <summary>
    /// Skips the base renaming and validation and only applies M through H.
    /// </summary>
    protected internal override void iP(){
        H(o,M,btx.GM());
    }
    protected internal override void it(){
        if (o.GetExec() == null){
            // bxa is cleared first, so every call here makes base.it() request the metadata again.
            bxa = null;
            base.it();
        }
         else{
            S();
            if (bxa == null){
                EvdeFen.Sql.SqlTable table = iu();
                try{
                    string catalogName = table.GetCatalog();
                    string schemaName = table.GetSchema();
                    string tableName = table.GetName();
                    // No overload selection is done on this path; all returned rows are used.
                    bxa = new lvY(((lrw)this).k().GetProcedureParameterMetadata(catalogName,schemaName,tableName));
                    J = new lvY();
                    EvdeFen.Sql.SpParameterInfo[] infos = bxa.X();
                    for (int i = 0 ; i < infos.Length ; i++){
                        EvdeFen.Sql.SpParameterInfo info = infos[i];
                        if ("*".Equals(info.GetParameterName()) && info.GetParamType() == 1){
                            bxa.S(info);
                            X = true;
                        }
                         else if (info.GetParamType() == 1 || info.GetParamType() == 4 || info.GetParamType() == 2){
                            J.m(info);
                        }
                    }
                }
                 catch (Exception e){
                    throw DD.p(e,ErrorSource.STMT);
                }
                if (o != null && o.GetStatement() != null && o.GetStatementType() == StatementType.EXEC){
                    x = new lvY();
                    F = new lDT<SqlValueExpression>();
                    SqlCollection<SqlColumn> columns = o.GetStatement().GetColumns();
                    // Values that are not parameters, or are anonymous, are skipped, so only named
                    // parameter columns are bound.
                    for (int i = 0 ; i < columns.Size() ; i++){
                        SqlColumn item = columns.Get(i);
                        SqlValueExpression sqlParam = (SqlValueExpression)(item.GetValueExpr());
                        if (!sqlParam.IsParameter()){
                            continue;
                        }
                        if (sqlParam.IsAnonymousParameter()){
                            continue;
                        }
                        // Lookup order: the exact column name; then the part before "#"; otherwise
                        // offset 1 when mc.re(name, "@") holds; otherwise the name with "@" added
                        // in front. A column still unmatched throws.
                        EvdeFen.Sql.SpParameterInfo pParam = g(item.GetColumnName(),0);
                        if (pParam == null){
                            int j = item.GetColumnName().IndexOf("#");
                            if (j > - 1){
                                pParam = g(item.GetColumnName().Substring(0,j),0);
                            }
                             else if (mc.re(item.GetColumnName(),"@")){
                                pParam = g(item.GetColumnName(),1);
                            }
                             else{
                                pParam = g("@" + item.GetColumnName(),0);
                            }
                        }
                        if (pParam == null){
                            throw oI.C(ErrorSource.STMT,"The parameter '{0}' does not exist.",item.GetColumnName());
                        }
                        x.m(pParam);
                        F.Add(sqlParam);
                    }
                }
            }
        }
    }
}
}
