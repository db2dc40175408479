/*
 * Several cooperating pieces of a SQL driver live here: a retry scheduler with growing delays, a
 * digits-plus-exponent number type that formats itself and converts to decimal, a connection-side
 * helper that builds SQLite cache databases from connection properties, a result cache that copies
 * query results into the in-memory SQLite database and expires them on a timer, and metadata
 * providers that forward to the DataConnection and memoize some lookups. CacheConnection owns the
 * SQLite data accesses. ResultCache reaches them through the statement's connection
 * (GetLinkedCache) and keeps a lowercased table-name map of CacheEntry timestamps. ExpiryTimer
 * polls that map every 15 seconds and evicts entries whose lifetime has passed.
 */
using System;
using EvdeFen.Sql;
using System.Threading;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;

namespace SqlNormalization
{
    /// <summary>
    /// Tracks one retry cycle for the wrapped counter. The state is a bit set, and each call to
    /// AdvanceSchedule moves nextRun one step further along the fixed delay table until the table
    /// runs out.
    /// </summary>
    class RefreshScheduler
    {
        /// <summary>
        /// Bit flags read by the Is* methods: 1 started, 2 paused, 4 refreshing, 16 finished. Value
        /// 8 is set when the delay table is exhausted and no accessor tests it. Most setters assign
        /// rather than OR, so they clear every other bit.
        /// </summary>
        private int state;

        /// <summary>
        /// Delays in minutes, used in order: 1, 3, 10, 30, 60, 120, 600 and 1440 (one day).
        /// AdvanceSchedule multiplies each one by 60 to get seconds.
        /// </summary>
        private readonly long[] intervals;

        /// <summary>
        /// Absolute time in seconds, on the same scale as GetCurrentSeconds, at which the next run
        /// is due. It stays at its last value after the delays run out.
        /// </summary>
        private long nextRun;

        private ICounter session;

        /// <summary>
        /// Only stored and returned here. The caller decides what time it records.
        /// </summary>
        private long lastCheck = 0L;

        /// <summary>
        /// Index of the next delay to use. Only AdvanceSchedule changes it, and Reset leaves it
        /// alone, so the backoff does not restart after a Reset.
        /// </summary>
        private int attempt = 0;

        public RefreshScheduler(ICounter session)
        {
            this.state = 1;
            this.intervals = new long[]
            {
                1L,
                3L,
                10L,
                30L,
                60L,
                120L,
                600L,
                1440L
            };
            this.session = session;
        }

        public ICounter GetSession()
        {
            return this.session;
        }

        /// <summary>
        /// Picks the next delay, or ends the cycle once all eight delays have been used. Either way
        /// it calls session.K() afterwards.
        /// </summary>
        public void AdvanceSchedule()
        {
            bool flag = !(this.attempt < this.intervals.Length);
            if (flag)
            {
                // This assignment replaces the whole state, so IsStarted, IsRefreshing and
                // IsFinished all turn false. No nextRun is computed in this case.
                this.state = 8;
            }
            else
            {
                // The post-increment uses the current delay and then advances the index. On the
                // first call attempt is 0, so nextRun = now + 1*60 seconds. On the second call it
                // is now + 3*60 = 180 seconds.
                this.nextRun = RefreshScheduler.GetCurrentSeconds() + this.intervals[this.attempt++] * 60L;
                this.state = 4;
            }
            this.session.K();
        }

        public void MarkFinished()
        {
            // ORs the bit in, unlike the other setters, so the refreshing or started bit stays set
            // alongside finished.
            this.state |= 16;
        }

        public bool IsPaused()
        {
            return (this.state & 2) != 0;
        }

        public bool IsStarted()
        {
            return (this.state & 1) != 0;
        }

        public bool IsRefreshing()
        {
            return (this.state & 4) != 0;
        }

        public bool IsFinished()
        {
            return (this.state & 16) != 0;
        }

        public long GetNextRunTime()
        {
            return this.nextRun;
        }

        public long GetLastCheckTime()
        {
            return this.lastCheck;
        }

        public void SetLastCheckTime(long time)
        {
            this.lastCheck = time;
        }

        public static long GetCurrentSeconds()
        {
            // Divides Clock.K() by 1000, treating it as milliseconds, the same unit CacheEntry
            // compares against lifetime*1000. Integer division drops the sub-second part.
            return Clock.K() / 1000L;
        }

        public long GetSessionId()
        {
            return this.session.I();
        }

        public void Pause()
        {
            this.session.E();
            // The plain assignment clears any finished or refreshing bit, so a paused scheduler
            // reports only IsPaused.
            this.state = 2;
        }

        public void Start()
        {
            this.session.K();
            // Sets the state back to started only. It does not touch attempt or nextRun.
            this.state = 1;
        }

        public void Reset()
        {
            // Unlike Start, this does not call into the session. The attempt index is kept, so the
            // next AdvanceSchedule continues with the following delay.
            this.state = 1;
        }
    }

    

    /// <summary>
    /// Holds an exact number as a string of digits times ten to the power of exponent: digits
    /// "12345" with exponent -2 is 123.45. Sign is kept separately in positive. The digit string is
    /// taken from the ValueSource only when it is first needed.
    /// </summary>
    public class NumericValue
    {
        private int exponent;

        private bool positive;

        private ValueSource source;

        /// <summary>
        /// Cache of source.ToString(), filled on first use by GetDigits. Every formatting and
        /// precision method goes through GetDigits rather than the source.
        /// </summary>
        private string digits;
        public NumericValue(string value, int exponent, bool positive) : this(new ValueSource(value), exponent, positive)
        {
        }

        internal NumericValue(ValueSource value, int exponent, bool positive)
        {
            this.source = value;
            this.exponent = exponent;
            this.positive = positive;
        }

        private string GetDigits()
        {
            string result;
            bool flag = this.digits == null;
            if (flag)
            {
                this.digits = this.source.ToString();
            }
            result = this.digits;
            return result;
        }

        /// <summary>
        /// Scale
        /// </summary>
        public int GetExponent()
        {
            return this.exponent;
        }

        /// <summary>
        /// DataType "precision"
        /// </summary>
        public int GetPrecision()
        {
            // Counts every digit the written-out value has. For exponent >= 0 the zeros implied by
            // the exponent count too: "123" with exponent 2 is 12300, so the precision is 5.
            int length = this.GetDigits().Length;
            int result;
            //with the scale being what it is, how many total digits are present
            bool flag = this.exponent >= 0;
            if (flag)
            {
                result = length + this.exponent;
            }
            else
            {
                // With a negative exponent, a value smaller than the leading digit position needs
                // extra leading zeros. "5" with exponent -3 is 0.005, giving 3. "12345" with
                // exponent -2 is 123.45, giving the digit count, 5.
                flag = -exponent <= length;
                if (!flag)
                {
                    result = -exponent;
                }
                else
                {
                    result = length;
                }
            }
            return result;
        }

        public bool IsPositive()
        {
            return this.positive;
        }

        /// <summary>
        /// Approximates our NumericValue as a .NET decimal type.
        /// </summary>
        /// <param name="maxDigits">The maximum number of digits</param>
        /// <returns>.NET decimal</returns>
        public decimal ToDecimal(int maxDigits)
        {
            // A non-positive digit limit returns zero without looking at the value. A value that
            // fits within maxDigits is parsed from its general form. Only an oversized value takes
            // the branch that builds an integer part and a fraction part by hand.
            bool flag = maxDigits <= 0;
            decimal result;
            if (flag)
            {
                result = new decimal(0);
            }
            else
            {
                // When the precision fits, the exact value is parsed. Otherwise the string is
                // rebuilt from at most maxDigits digits; the code has no rounding step.
                flag = this.GetPrecision() > maxDigits;
                if (flag)
                {
                    string text = this.GetDigits();
                    // num is the number of digits before the decimal point. It is zero or negative
                    // when the value is below one. For "123" with exponent -5 (0.00123), num is
                    // -2.
                    int num = text.Length + this.GetExponent();
                    string value;
                    string str;
                    // Pure fraction: the integer part is "0" and the fraction starts with -num
                    // zeros. With 0.00123 and maxDigits 2, both kept places are leading zeros, so
                    // the fraction becomes "0" and the result is 0.
                    flag = num <= 0;
                    if (flag)
                    {
                        value = "0";
                        flag = maxDigits <= -num;
                        if (flag)
                        {
                            str = "0";
                        }
                        else
                        {
                            // The fraction needs -num leading zeros plus the digits. Only when
                            // that total exceeds maxDigits is the digit string shortened to
                            // maxDigits minus the zero count.
                            flag = maxDigits < text.Length + -num;
                            if (flag)
                            {
                                str = this.Zeros(-num) + StringSlicer.n(text, 0, maxDigits - -num);
                            }
                            else
                            {
                                str = this.Zeros(-num) + text;
                            }
                        }
                    }
                    else
                    {
                        // num >= digit count means the exponent is zero or positive, so the value
                        // is a whole number and the fraction is just "0".
                        flag = num >= text.Length;
                        if (flag)
                        {
                            str = "0";
                            flag = maxDigits <= text.Length;
                            if (flag)
                            {
                                // The integer part keeps maxDigits significant digits and is padded
                                // back to its full width. For digits "12345", exponent 0 and
                                // maxDigits 3 this gives "12300", so the magnitude is kept.
                                value = ((text.Length == maxDigits) ? text : StringSlicer.n(text, 0, maxDigits)) + this.Zeros(num - maxDigits);
                            }
                            else
                            {
                                // Both branches pad the digits with num - length zeros, so they
                                // produce the same integer part.
                                flag = maxDigits >= num;
                                if (flag)
                                {
                                    value = ((num == text.Length) ? text : (text + this.Zeros(num - text.Length)));
                                }
                                else
                                {
                                    // The integer part is padded back to its full width here too,
                                    // so the magnitude is kept.
                                    value = text + this.Zeros(num - text.Length);
                                }
                            }
                        }
                        else
                        {
                            // Mixed value with the limit at or below the integer width: the
                            // fraction is dropped and the integer part is padded back to num
                            // digits. Zeros returns "" when num - maxDigits is zero.
                            flag = maxDigits <= num;
                            if (flag)
                            {
                                value = StringSlicer.n(text, 0, maxDigits) + this.Zeros(num - maxDigits);
                                str = "0";
                            }
                            else
                            {
                                // Otherwise the integer part is the first num digits, and the
                                // fraction is taken from position num, bounded by either the digit
                                // count or maxDigits.
                                flag = maxDigits >= text.Length;
                                if (flag)
                                {
                                    value = StringSlicer.n(text, 0, num);
                                    str = StringSlicer.n(text, num, text.Length);
                                }
                                else
                                {
                                    value = StringSlicer.n(text, 0, num);
                                    str = StringSlicer.n(text, num, maxDigits);
                                }
                            }
                        }
                    }
                    // Joins sign, integer part and fraction into a plain "-123.45" style string.
                    // decimal.Parse with the default Number style accepts the leading sign and the
                    // point.
                    string s = (this.IsPositive() ? "" : "-") + value + "." + str;
                    result = decimal.Parse(s, System.Globalization.CultureInfo.InvariantCulture);
                }
                else
                {
                    // ToString uses the general format, such as "12345E-2". NumberStyles.Any is
                    // needed here because it allows the exponent part that the default style
                    // rejects.
                    string s = this.ToString();
                    result = decimal.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                }
            }
            return result;
        }

        /// <summary>
        /// Writes the value in one of three forms chosen by the static format codes. Any code other
        /// than Plain or Scientific falls through to the general digits-E-exponent form. Plain and
        /// Scientific first move trailing zeros of the digit string into the exponent, which leaves
        /// the value unchanged.
        /// </summary>
        public string Format(int format)
        {
            string text = this.GetDigits();
            bool flag = format == NumericValue.PlainFormat;
            string result;
            if (flag)
            {
                int num = this.exponent;
                // Shifting trailing zeros into the exponent keeps the output short. "1200" with
                // exponent -1 becomes "12" with exponent 1, and is written as 120.
                int num2 = this.CountTrailingZeros(text);
                flag = num2 > 0;
                if (flag)
                {
                    text = StringSlicer.n(text, 0, text.Length - num2);
                    num += num2;
                }
                SqlTextBuilder builder = new SqlTextBuilder();
                // A zero exponent writes the digits as they are. A positive one appends that many
                // zeros, so "12" with exponent 3 gives "12000".
                flag = num == 0;
                if (flag)
                {
                    flag = !this.positive;
                    if (flag)
                    {
                        builder.Append("-");
                    }
                    builder.Append(text);
                }
                else
                {
                    flag = num > 0;
                    if (flag)
                    {
                        flag = !this.positive;
                        if (flag)
                        {
                            builder.Append("-");
                        }
                        builder.Append(text);
                        builder.Append(this.Zeros(num));
                    }
                    else
                    {
                        // num3 is the count of integer digits. For "12345" with exponent -2 it is
                        // 3, so the point goes after "123". Zero means every digit is fractional
                        // and "0." leads. A negative value means -num3 extra zeros sit between
                        // "0." and the digits, as in "5" with exponent -3 giving 0.005.
                        int num3 = text.Length - -num;
                        flag = num3 == 0;
                        if (flag)
                        {
                            builder.MV(0, "0.");
                            builder.Append(text);
                        }
                        else
                        {
                            flag = num3 > 0;
                            if (flag)
                            {
                                builder.Append(text);
                                builder.MV(num3, ".");
                            }
                            else
                            {
                                builder.Append(text);
                                builder.MV(0, this.Zeros(-num3));
                                builder.MV(0, "0.");
                            }
                        }
                        flag = !this.positive;
                        if (flag)
                        {
                            // The sign is added last because the earlier steps build the text from
                            // the front.
                            builder.MV(0, "-");
                        }
                    }
                }
                result = builder.ToString();
            }
            else
            {
                flag = format == NumericValue.ScientificFormat;
                if (flag)
                {
                    int num = this.exponent;
                    int num2 = this.CountTrailingZeros(text);
                    flag = num2 > 0;
                    if (flag)
                    {
                        text = StringSlicer.n(text, 0, text.Length - num2);
                        num += num2;
                    }
                    SqlTextBuilder builder = new SqlTextBuilder();
                    builder.Append(text);
                    // The mantissa keeps one digit before the point. A single-digit mantissa gets
                    // a trailing "0", so 5 is written as "5.0".
                    builder.MV(1, ".");

                    flag = text.Length == 1;
                    if (flag)
                    {
                        builder.Append("0");
                    }

                    flag = num >= 0;
                    if (flag)
                    {
                        // With one digit before the point, the printed exponent is digit count
                        // minus one plus the stored exponent. "12" with exponent 3 gives 1.2E+4,
                        // and a zero result prints no exponent.
                        int num4 = text.Length - 1 + num;
                        flag = num4 > 0;
                        if (flag)
                        {
                            builder.Append("E+");
                            builder.Append(num4);
                        }
                    }
                    else
                    {
                        // Same rule for a negative stored exponent. "12345" with exponent -2 gives
                        // 4 - 2 = 2, so 1.2345E+2. "5" with exponent -3 gives -3, so 5.0E-3.
                        int num3 = text.Length - 1 - -num;
                        flag = num3 > 0;
                        if (flag)
                        {
                            builder.Append("E+");
                            builder.Append(num3);
                        }
                        else
                        {
                            flag = num3 < 0;
                            if (flag)
                            {
                                builder.Append("E-");
                                builder.Append(-num3);
                            }
                        }
                    }
                    flag = !this.positive;
                    if (flag)
                    {
                        builder.MV(0, "-");
                    }
                    result = builder.ToString();
                }
                else
                {
                    // General form: sign, raw digits, then the stored exponent, without
                    // trailing-zero stripping. "12345" with exponent -2 prints "12345E-2".
                    // ToDecimal parses this form.
                    SqlTextBuilder builder = new SqlTextBuilder();
                    flag = !this.positive;
                    if (flag)
                    {
                        builder.Append("-");
                    }
                    builder.Append(text);
                    flag = this.exponent != 0;
                    if (flag)
                    {
                        flag = this.exponent > 0;
                        if (flag)
                        {
                            builder.Append("E+");
                            builder.Append(this.exponent);
                        }
                        else
                        {
                            builder.Append("E-");
                            builder.Append(-this.exponent);
                        }
                    }
                    result = builder.ToString();
                }
            }
            return result;
        }

        public override string ToString()
        {
            return this.Format(NumericValue.GeneralFormat);
        }

        /// <summary>
        /// Returns count zeros. A zero or negative count gives an empty string, which several
        /// ToDecimal branches rely on.
        /// </summary>
        private string Zeros(int count)
        {
            SqlTextBuilder builder = new SqlTextBuilder();
            while (count-- > 0)
            {
                builder.Append('0');
            }
            return builder.ToString();
        }

        /// <summary>
        /// Scans from the end but stops before index 1, so the first two characters are never
        /// counted. "1000" reports 2 and becomes "10", not "1".
        /// </summary>
        private int CountTrailingZeros(string value)
        {
            int num = 0;
            int num2 = value.Length - 1;
            while (num2 > 1 && value[num2] == '0')
            {
                num++;
                num2--;
            }
            return num;
        }

        public static int GeneralFormat = 0;

        public static int PlainFormat = 1;

        public static int ScientificFormat = 2;
    }

   

    /// <summary>
    /// Empty base that leaves MapColumn to subclasses; it adds nothing beyond the IColumnBinder
    /// contract.
    /// </summary>
    internal abstract class ColumnBinderBase2 : IColumnBinder
    {
        public abstract ByteStream MapColumn(DataConnection connection, EvdeFen.Sql.ColumnInfo column, IPropertyBag properties);

        protected ColumnBinderBase2()
        {
        }
    }

    /// <summary>
    /// Builds and holds the SQLite databases a DataConnection uses for caching: an in-memory or
    /// file-backed query cache, a design-time metadata file database, and a metadata cache. Each is
    /// created lazily on first request and kept until CloseConnections.
    /// </summary>
    public class CacheConnection
    {
        private DataConnection connection;

        private DataAccessFactory factory;

        private CachedDataAccess metadataCache;

        private RealDataAccessHolder memoryDatabase;

        private DesignTimeMetadataCache fileDatabase;

        public string DefaultFileName = "cache.db";

        /// <summary>
        /// Lifetime in seconds handed to ResultCache entries. -1, the value when the querycache
        /// property is absent, means entries never expire by age.
        /// </summary>
        private int queryCacheLimit = -1;

        public CacheConnection(DataConnection connection)
        {
            this.connection = connection;
        }

        public void ValidateSettings()
        {
            string provider = this.GetCacheProvider();
            string cacheConnection = this.GetCacheConnectionString();
            // Setup passes when the provider passes the StringSlicer.O test against the default
            // SQLite provider, or when a cache connection string can be derived. Otherwise it
            // throws with CORE_CONNECTION_CONFIG.
            bool flag = StringSlicer.O(provider, GetDefaultProvider()) || !StringHelper.IsNullOrEmpty(cacheConnection);
            if (!flag)
            {
                throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.CORE, ErrorCodes.CORE_CONNECTION_CONFIG, "The Cache Connection property was not set.", new object[0]);
            }
            string connectionProperty = this.connection.GetConnectionProperty("querycache");
            flag = (connectionProperty != null && connectionProperty.Length > 0);
            if (flag)
            {
                // The limit is set to 0 before parsing. A non-numeric querycache value is rethrown
                // as a configuration error rather than leaving the default -1. "60" gives a
                // 60-second lifetime.
                this.queryCacheLimit = 0;
                try
                {
                    this.queryCacheLimit = int.Parse(connectionProperty);
                }
                catch (Exception)
                {
                    throw DriverExceptionFactory.CreateDriverExceptionWithCode(EvdeFen.Sql.ErrorSource.CORE, ErrorCodes.CORE_CONNECTION_CONFIG, "The QueryCache property requires a numeric value.", new object[0]);
                }
            }
        }

        /// <summary>
        /// Shuts down the memory database, the file database, the metadata cache and then the
        /// factory. Each of the first three is in its own try block, so a failure in one does not
        /// skip the rest. The fields are not cleared afterwards.
        /// </summary>
        public void CloseConnections()
        {
            Exception ex;
            bool flag = this.memoryDatabase != null;
            if (flag)
            {
                try
                {
                    this.memoryDatabase.GetDataAccess().Disconnect();
                }
                catch (Exception e)
                {
                    ex = e;
                }
            }
            flag = (this.fileDatabase != null);
            if (flag)
            {
                try
                {
                    this.fileDatabase.GetDataAccess().Disconnect();
                }
                catch (Exception e)
                {
                    ex = e;
                }
            }
            flag = (this.metadataCache != null);
            if (flag)
            {
                try
                {
                    this.metadataCache.Q();
                }
                catch (Exception e)
                {
                    ex = e;
                }
            }
            flag = (this.factory != null);
            if (flag)
            {
                this.factory.DisconnectAll();
            }
        }

        public int GetQueryCacheLimit()
        {
            return this.queryCacheLimit;
        }

        /// <summary>
        /// With create false this only returns what exists, which can be null. With create true the
        /// first call builds and connects the SQLite data access.
        /// </summary>
        public RealDataAccessHolder GetMemoryDatabase(bool create)
        {
            bool flag = this.memoryDatabase == null && create;
            RealDataAccessHolder result;
            if (flag)
            {
                string text = this.connection.GetConnectionProperty("QueryCacheLocation");
                flag = !StringHelper.IsNullOrEmpty(text);
                string str;
                if (flag)
                {
                    str = "//" + text;
                }
                else
                {
                    str = ":memory:";
                }
                IRealDbDataAccess realDataAccess = this.CreateDataAccess("System.Data.SQLite", "data source=file:" + str);
                realDataAccess.Connect();
                RealDataAccessHolder holder = new RealDataAccessHolder();
                holder.SetDataAccess(realDataAccess);
                this.memoryDatabase = holder;
            }
            result = this.memoryDatabase;
            return result;
        }

        /// <summary>
        /// Creates the file database once, from the path built by GetFileDatabasePath. The cache
        /// object is refreshed with that path before the data access is connected and attached to
        /// it.
        /// </summary>
        public DesignTimeMetadataCache GetFileDatabase()
        {
            bool flag = this.fileDatabase == null;
            DesignTimeMetadataCache result;
            if (flag)
            {
                string text = this.GetFileDatabasePath();
                IRealDbDataAccess realDataAccess = this.CreateDataAccess("System.Data.SQLite", "data source=" + text);
                DesignTimeMetadataCache cache = new DesignTimeMetadataCache(text);
                cache.RefreshCache(null, text);
                realDataAccess.Connect();
                cache.SetDataAccess(realDataAccess);
                this.fileDatabase = cache;
            }
            result = this.fileDatabase;
            return result;
        }

        public CachedDataAccess GetMetadataCache()
        {
            bool flag = this.metadataCache == null;
            if (flag)
            {
                this.metadataCache = new CachedDataAccess(this.connection, null);
            }
            return this.metadataCache;
        }

        /// <summary>
        /// Chooses a SQLite file path. If the connection's location yields a directory, the default
        /// file name is combined with it. Otherwise it tries a file named after the executing
        /// assembly and, failing that, a fixed subfolder of the user's application-data folder.
        /// </summary>
        public string GetAssemblyDatabasePath()
        {
            string text = "";
            string location = connection.GetLocationPath();
            string str = StringHelper.fg(location);
            string str2 = StringHelper.pJ(connection.GetLocationPath(), false);
            bool flag = !StringHelper.IsNullOrEmpty(str);
            string result;
            if (flag)
            {
                result = StringHelper.O(str, this.DefaultFileName);
            }
            else
            {
                flag = !StringHelper.IsNullOrEmpty(str2);
                if (flag)
                {
                    StringHelper.O(str2, this.DefaultFileName);
                }

                // The probe below runs under the static SyncRoot, so two threads cannot create and
                // delete the same test file at once.
                object obj = SyncRoot;
                string name = "cache.db";
                bool flag2 = false;
                bool flag3 = false;
                bool lockTaken = false;
                FileStream fileStream = null;

                try
                {
                    Monitor.Enter(obj, ref lockTaken);
                    try
                    {
                        Assembly executingAssembly = Assembly.GetExecutingAssembly();
                        // The probe opens the file with OpenOrCreate and read/write access to
                        // prove the location is writable. flag2 records whether the file already
                        // existed, so only a file the probe created is deleted again in the
                        // finally block.
                        name = executingAssembly.GetName().Name + ".db";
                        if (!executingAssembly.GlobalAssemblyCache)
                        {
                            text = StringHelper.pJ(name, true);
                            flag2 = !File.Exists(text);
                            // If Open throws, the empty catch leaves flag3 false and the fallback
                            // below is used. Assemblies in the global assembly cache skip the
                            // probe entirely.
                            fileStream = File.Open(text, FileMode.OpenOrCreate, FileAccess.ReadWrite);
                            flag3 = true;
                        }
                    }
                    catch (Exception exception)
                    {
                    }
                    finally
                    {
                        if (fileStream != null)
                        {
                            fileStream.Close();
                            try
                            {
                                if (flag2)
                                {
                                    File.Delete(text);
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(obj);
                    }
                }
                if (!flag3)
                {
                    try
                    {
                        // The fallback directory is created if missing. Any failure here turns the
                        // result into an empty string.
                        string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CData");
                        text = Path.Combine(path, name);
                        if (!Directory.Exists(path))
                        {
                            Directory.CreateDirectory(path);
                        }
                    }
                    catch (Exception exception2)
                    {
                        text = "";
                    }
                }
                result = text;
            }
            return result;
        }

        public string GetCacheProvider()
        {
            string text = null;
            // An empty or missing cacheprovider property falls back to the SQLite provider name.
            text = this.connection.GetConnectionProperty("cacheprovider");
            bool flag = text == null || text.Length <= 0;
            string result;
            if (flag)
            {
                result = GetDefaultProvider();
            }
            else
            {
                result = text;
            }
            return result;
        }

        /// <summary>
        /// An explicit cacheconnection property wins. Otherwise a connection string is derived only
        /// for the default provider (compared case-insensitively) and only when cachelocation is
        /// set. In every other case the empty or null property value is returned.
        /// </summary>
        public string GetCacheConnectionString()
        {
            string s = this.GetCacheProvider();
            string text = this.connection.GetConnectionProperty("cacheconnection");
            bool flag = StringHelper.IsNullOrEmpty(text);
            if (flag)
            {
                string text2 = this.GetCacheLocation();
                flag = s.ToLower().Equals(GetDefaultProvider().ToLower());
                if (flag)
                {
                    flag = !StringHelper.IsNullOrEmpty(text2);
                    if (flag)
                    {
                        try
                        {
                            // If StringHelper.S throws, the location is used unchanged in the data
                            // source.
                            text2 = StringHelper.S(text2, this.DefaultFileName);
                        }
                        catch (Exception exception)
                        {
                        }
                        text = "data source=" + text2;
                    }
                }
            }
            return text;
        }

        private static string GetDefaultProvider()
        {
            return "System.Data.SQLite";
        }

        private string GetCacheLocation()
        {
            string text = this.connection.GetConnectionProperty("cachelocation");
            bool flag = !StringHelper.IsNullOrEmpty(text);
            if (flag)
            {
                text = StringHelper.xj(text);
            }
            return text;
        }

        /// <summary>
        /// One factory per CacheConnection. Every data access is created through it, and
        /// CloseConnections calls DisconnectAll on it.
        /// </summary>
        private DataAccessFactory GetFactory()
        {
            bool flag = this.factory == null;
            if (flag)
            {
                this.factory = new DataAccessFactory(this.connection);
            }
            return this.factory;
        }

        /// <summary>
        /// Each data access is tagged with this connection's id along with the provider name and
        /// connection string.
        /// </summary>
        private IRealDbDataAccess CreateDataAccess(string providerName, string connectionString)
        {
            PropertyBag properties = new PropertyBag();
            properties.H("providername", providerName);
            properties.H("connectionstring", connectionString);
            properties.H("userconnectionid", this.connection.GetConnectionId());
            return this.GetFactory().CreateDataAccess(providerName, properties);
        }

        /// <summary>
        /// Returns the unset cachelocation as is, null or empty. Otherwise it makes sure the
        /// directory exists and returns a fixed database file name inside it. A directory that
        /// cannot be created is reported as a driver exception carrying the underlying message.
        /// </summary>
        private string GetFileDatabasePath()
        {
            string text = this.connection.GetConnectionProperty("cachelocation");
            bool flag = StringHelper.IsNullOrEmpty(text);
            string result;
            if (flag)
            {
                result = text;
            }
            else
            {
                text = StringHelper.xj(text);
                DirectoryInfo directoryInfo = new DirectoryInfo(text);
                flag = !directoryInfo.Exists;
                if (flag)
                {
                    try
                    {
                        directoryInfo.Create();
                    }
                    catch (Exception e)
                    {
                        ErrorSource errorSource = ErrorSource.CORE;
                        string message = "The metadata used for additional design-time integration could not be loaded.";
                        object[] array = new object[1];
                        array[0] = e.Message;
                        throw DriverExceptionFactory.CreateDriverException(errorSource, message, array);
                    }
                }
                result = Path.Combine(text, "PowerBIXMLAEFCache.db");
            }
            return result;
        }

        /// <summary>
        /// Static lock object used by the assembly-path probe. It refers to the same object as
        /// DataConnection.bwc, so it is shared with any code that locks that object.
        /// </summary>
        private static object SyncRoot = DataConnection.bwc;
    }

    /// <summary>
    /// Copies query results into the connection's SQLite memory database, one table per source
    /// table name, and answers later queries from that copy. Access goes through Dispatch, which
    /// holds the static syncRoot. Each cached table has a CacheEntry whose age decides when it is
    /// rebuilt or evicted.
    /// </summary>
    internal class ResultCache
    {
        /// <summary>
        /// Chooses between the connection's querycache limit and cacheLifetime when EnsureCached
        /// picks a lifetime.
        /// </summary>
        private bool useQueryCacheSetting = true;

        private int cacheLifetime = -1;

        /// <summary>
        /// Keys are lowercased table names, so "Orders" and "ORDERS" share one entry.
        /// </summary>
        private KeyedMap<string, CacheEntry> entries = new KeyedMap<string, CacheEntry>();

        private ExpiryTimer expiryTimer = null;

        private ResultCache()
        {
            this.expiryTimer = new ExpiryTimer(this);
        }

        /// <summary>
        /// Routes through Dispatch with operation 1, the drop branch. Any exception is swallowed,
        /// so the timer thread that calls this never sees a failure.
        /// </summary>
        public void Evict(string tableName)
        {
            try
            {
                this.Dispatch(1, tableName);
            }
            catch (Exception exception)
            {
            }
        }

        /// <summary>
        /// Collects the keys under syncRoot and returns them as an array, so EvictExpired can walk
        /// them without holding the lock while evictions change the map.
        /// </summary>
        public string[] GetEntryKeys()
        {
            ItemCollection<string> keys = new ItemCollection<string>();
            lock (syncRoot)
            {
                IValueHolder enumerator = this.entries.f();
                while (enumerator.pr())
                {
                    keys.Add((string)enumerator.pE());
                }
            }
            return keys.ToArrayOf(typeof(string));
        }

        public CacheEntry GetEntry(string tableName)
        {
            CacheEntry result;
            lock (syncRoot)
            {
                result = this.entries.v(tableName.ToLower());
            }
            return result;
        }

        /// <summary>
        /// Takes no lock itself. It is called from EnsureCached, which already runs inside
        /// Dispatch's lock.
        /// </summary>
        private bool Contains(string tableName)
        {
            return this.entries.ContainsKey(tableName.ToLower());
        }

        /// <summary>
        /// Fills or changes the cached table for the statement's SELECT and reports whether usable
        /// rows now exist. Mode 3 deletes matching rows in the cache. Mode 2 caches the statement's
        /// own query. Any other mode caches the whole table. A call with no data access, or on a
        /// statement without a SELECT, does nothing and returns false.
        /// </summary>
        private bool Populate(IDataAccess dataAccess, int mode, StatementBase statement, int lifetime)
        {
            bool flag = dataAccess == null;
            bool result;
            if (flag)
            {
                result = false;
            }
            else
            {
                SqlParser sqlParser = statement.GetParser();
                flag = sqlParser.GetSelect() == null;
                if (flag)
                {
                    result = false;
                }
                else
                {
                    string name = sqlParser.GetSelect().GetTable().GetName();
                    string schemaName = sqlParser.GetSelect().GetTable().GetSchema();
                    IDataStatement dataStatement = null;
                    IResultSet resultSet = null;
                    int num = 0;
                    try
                    {
                        // Mode 3 builds a DELETE with the original table and criteria and runs it
                        // against the cache copy with the same parameters. When the
                        // ColumnDefinitionFactory.S check fails, no delete runs and num stays 0.
                        flag = mode == 3;
                        if (flag)
                        {
                            flag = ColumnDefinitionFactory.S(dataAccess, SqlTable.CreateBuilder(name).Build());
                            if (flag)
                            {
                                SqlStatement sqlStatement = sqlParser.GetStatement();
                                SqlDeleteStatement sqlDeleteStatement = new SqlDeleteStatement(null);
                                sqlDeleteStatement.SetTable(sqlStatement.GetTable());
                                sqlDeleteStatement.SetCriteria(sqlStatement.GetCriteria());
                                dataStatement = dataAccess.CreateStatement(new SQLQuery(SqlParser.Parse(SqlBuilder.CreateBuilder().Build(sqlDeleteStatement)), 1));
                                resultSet = dataAccess.ExecuteQuery(dataStatement, statement.GetParameters2(), 0);
                                num = resultSet.GetRowsAffected();
                            }
                            else
                            {
                                num = 0;
                            }
                        }
                        else
                        {
                            int queryCacheMilliseconds = 58;
                            int refreshCache = 0;
                            SqlParser sqlParser2;
                            // Mode 2 prefixes the statement's own SQL with CACHE. Other modes
                            // cache SELECT * from the bracketed [schema].[table], or just [table]
                            // when there is no schema, and set refreshCache to 1.
                            flag = mode == 2;
                            if (flag)
                            {
                                sqlParser2 = SqlParser.Parse("CACHE " + SqlBuilder.CreateBuilder().Build(sqlParser.GetStatement()));
                            }
                            else
                            {
                                string[] parts = new string[5];
                                parts[0] = "CACHE SELECT * FROM ";
                                parts[1] = (StringHelper.IsNullOrEmpty(schemaName) ? "" : ("[" + schemaName + "]."));
                                parts[2] = "[";
                                parts[3] = name;
                                parts[4] = "]";
                                sqlParser2 = SqlParser.Parse(string.Concat(parts));
                                refreshCache = 1;
                            }
                            // The handler is given the connection, the CACHE parse and the cache
                            // data access, and ResolveTable is called before the data access is
                            // attached. It runs with the caller's parameters, and its
                            // rows-affected count decides the outcome.
                            CacheQueryHandler handler = new CacheQueryHandler(false);
                            handler.SetConnection(statement.GetConnection());
                            handler.SetParser(sqlParser2);
                            handler.SetAttempt(1);
                            handler.ResolveTable();
                            handler.SetDataAccess(dataAccess);
                            handler.CacheOptions.u = queryCacheMilliseconds;
                            handler.CacheOptions.Q = refreshCache;
                            handler.CacheOptions.i = 0;
                            resultSet = handler.Execute(statement.GetParameters2());
                            num = resultSet.GetRowsAffected();
                        }
                    }
                    finally
                    {
                        // Result set and statement are closed even when execution threw, and
                        // errors from closing are ignored so they cannot hide the original
                        // exception.
                        flag = (resultSet != null);
                        if (flag)
                        {
                            try
                            {
                                resultSet.Close();
                            }
                            catch (Exception exception)
                            {
                            }
                        }
                        flag = (dataStatement != null);
                        if (flag)
                        {
                            try
                            {
                                dataStatement.Close();
                            }
                            catch (Exception exception2)
                            {
                            }
                        }
                    }
                    // Zero rows affected means there is nothing worth keeping. A table already
                    // tracked in entries is dropped, and a new one is simply not recorded. With
                    // rows, the entry is created or replaced, so its age starts again.
                    flag = (num <= 0);
                    if (flag)
                    {
                        this.DropTable(dataAccess, name);
                        result = false;
                    }
                    else
                    {
                        this.AddEntry(name, lifetime);
                        result = true;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Replacing an existing key resets its creation time. Starting the timer is a no-op when
        /// it already runs.
        /// </summary>
        private void AddEntry(string tableName, int lifetime)
        {
            this.entries.v(tableName.ToLower(), new CacheEntry(lifetime));
            this.expiryTimer.Start();
        }

        /// <summary>
        /// Every cache operation runs under the static syncRoot, shared by all instances. Operation
        /// 1 drops a table and never creates the memory database. Every other operation creates it
        /// if needed and goes through ExecuteCached.
        /// </summary>
        private object Dispatch(int operation, object argument)
        {
            object result;
            lock (syncRoot)
            {
                StatementBase statement = (StatementBase)argument;
                CacheConnection cacheConnection = statement.GetConnection().GetLinkedCache();
                IDataAccess dataAccess = null;
                if (operation == 1)
                {
                    dataAccess = cacheConnection.GetMemoryDatabase(false).GetDataAccess();
                    string tableName = (string)argument;
                    this.DropTable(dataAccess, tableName);
                    result = null;
                }
                else
                {
                    dataAccess = cacheConnection.GetMemoryDatabase(true).GetDataAccess();
                    result = this.ExecuteCached(dataAccess, operation, argument);
                }
            }
            return result;
        }

        /// <summary>
        /// Makes sure the cached table is current for the mode, then runs the statement's own
        /// SELECT against the cache. It returns null when the cache could not be prepared or the
        /// query failed; a failed query also drops the table so the next call rebuilds it.
        /// </summary>
        private object ExecuteCached(IDataAccess dataAccess, int mode, object argument)
        {
            StatementBase statement = (StatementBase)argument;
            SqlParser sqlParser = statement.GetParser();
            string tableName = sqlParser.GetSelect().GetTableName();
            bool flag = this.EnsureCached(dataAccess, statement, mode);
            object result;
            if (flag)
            {
                try
                {
                    result = dataAccess.ExecuteQuery(dataAccess.CreateStatement(new SQLQuery(sqlParser, 1)), statement.GetParameters2(), 0);
                }
                catch (Exception exception)
                {
                    this.DropTable(dataAccess, tableName);
                    result = null;
                }
            }
            else
            {
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Acts only on names tracked in entries; untracked tables are left in the database. If
        /// dropping the table throws, the whole map is cleared. When no entries remain afterwards,
        /// Clear also stops the timer.
        /// </summary>
        private void DropTable(IDataAccess dataAccess, string tableName)
        {
            bool flag = dataAccess == null;
            if (!flag)
            {
                flag = this.entries.ContainsKey(tableName.ToLower());
                if (flag)
                {
                    try
                    {
                        ColumnDefinitionFactory.x(dataAccess, SqlTable.CreateBuilder(tableName).Build());
                    }
                    catch (Exception exception)
                    {
                        this.Clear();
                    }
                    this.entries.u(tableName.ToLower());
                }
                flag = (this.entries.S() <= 0);
                if (flag)
                {
                    this.Clear();
                }
            }
        }

        /// <summary>
        /// Mode 0 reuses a tracked table until it is older than the lifetime. Every other mode, and
        /// any missing or expired entry, repopulates.
        /// </summary>
        private bool EnsureCached(IDataAccess dataAccess, StatementBase statement, int mode)
        {
            SqlQueryStatement select = statement.GetParser().GetSelect();
            DataConnection dataConnection = statement.GetConnection();
            CacheConnection cacheConnection = dataConnection.GetLinkedCache();
            // With querycache=60 an entry created 90 seconds ago counts as expired here and is
            // rebuilt. With querycache unset the limit is -1 and age never forces a rebuild.
            int num = this.useQueryCacheSetting ? cacheConnection.GetQueryCacheLimit() : this.cacheLifetime;
            bool flag = mode == 0 && this.Contains(select.GetTableName());
            bool result;
            if (flag)
            {
                CacheEntry entry = this.GetEntry(select.GetTableName());
                flag = !entry.IsExpiredAfter(num);
                if (flag)
                {
                    result = true;
                    return result;
                }
                this.DropTable(dataAccess, select.GetTableName());
            }
            result = this.Populate(dataAccess, mode, statement, num);
            return result;
        }

        /// <summary>
        /// Stops the timer before emptying the map, so no tick walks an empty cache. Cached tables
        /// are not dropped from SQLite here.
        /// </summary>
        private void Clear()
        {
            this.expiryTimer.Stop();
            this.entries.Clear();
        }

        /// <summary>
        /// Static map of ResultCache instances by string key; no shown code reads or writes it.
        /// </summary>
        private static KeyedMap<string, ResultCache> instances = new KeyedMap<string, ResultCache>();

        private static object syncRoot = new object();
    }

    /// <summary>
    /// Polls its ResultCache on a System.Threading.Timer thread and evicts entries whose own
    /// lifetime has passed. It runs only while at least one entry has been added since the last
    /// Stop.
    /// </summary>
    internal sealed class ExpiryTimer
    {
        private ResultCache cache;

        private Timer timer = null;

        public ExpiryTimer(ResultCache cache)
        {
            this.cache = cache;
        }

        public void Start()
        {
            bool flag = this.timer != null;
            if (!flag)
            {
                // Due time 0 runs the first check at once. The period 15000 ms then repeats it
                // every 15 seconds. A second Start while running is ignored.
                this.timer = new Timer(new TimerCallback(this.OnTick), null, 0, 15000);
            }
        }

        /// <summary>
        /// Works on a key snapshot, so entries added or removed during the loop do not disturb it.
        /// A key already gone yields a null entry and is skipped.
        /// </summary>
        private void EvictExpired()
        {
            string[] array = this.cache.GetEntryKeys();
            string[] array2 = array;
            for (int i = 0; i < array2.Length; i++)
            {
                string text = array2[i];
                CacheEntry entry = this.cache.GetEntry(text);
                bool flag = entry != null && entry.IsExpired();
                if (flag)
                {
                    this.cache.Evict(text);
                }
            }
        }

        /// <summary>
        /// Disposes and forgets the timer, so a later Start creates a fresh one.
        /// </summary>
        public void Stop()
        {
            bool flag = this.timer != null;
            if (flag)
            {
                this.timer.Dispose();
            }
            this.timer = null;
        }

        private void OnTick(object state)
        {
            this.EvictExpired();
        }
    }

    /// <summary>
    /// Records when a cached table was filled, by Clock.K(), and how many seconds it may live.
    /// </summary>
    internal class CacheEntry
    {
        private long created;

        private int lifetime;

        public CacheEntry(int lifetime)
        {
            this.created = Clock.K();
            this.lifetime = lifetime;
        }

        /// <summary>
        /// Uses the lifetime given at creation. -1 never expires. Lifetime 30 expires once more
        /// than 30000 units of Clock.K() have passed. Zero expires after any elapsed time.
        /// </summary>
        public bool IsExpired()
        {
            bool flag = this.lifetime == -1;
            bool result;
            if (flag)
            {
                result = false;
            }
            else
            {
                long tickCount = Clock.K();
                // lifetime * 1000 is computed in int before widening, so lifetimes above 2147483
                // seconds wrap around.
                result = (tickCount - this.created > (long)(this.lifetime * 1000));
            }
            return result;
        }

        /// <summary>
        /// Same test as IsExpired but with a lifetime supplied by the caller. EnsureCached passes
        /// its current limit, so a changed querycache value applies to existing entries too.
        /// </summary>
        public bool IsExpiredAfter(int seconds)
        {
            bool flag = seconds == -1;
            bool result;
            if (flag)
            {
                result = false;
            }
            else
            {
                long tickCount = Clock.K();
                result = (tickCount - this.created > (long)(seconds * 1000));
            }
            return result;
        }
    }

    /// <summary>
    /// Answers metadata requests by forwarding each one directly to the DataConnection, with no
    /// caching of its own.
    /// </summary>
    internal class MetadataProvider : IDataMetadata
    {
        private readonly DataConnection connection;

        public MetadataProvider(DataConnection connection)
        {
            this.connection = connection;
        }

        public virtual ColumnInfo[] GetColumnMetadata(string catalog, string schema, string table)
        {
            return this.connection.GetColumns(catalog, schema, table);
        }

        /// <summary>
        /// The flag set is fixed for every procedure and is passed unchanged to
        /// ReadProcedureParameters.
        /// </summary>
        public virtual SpParameterInfo[] GetProcedureParameterMetadata(string catalog, string schema, string procedure)
        {
            GroupFlags flags = new GroupFlags();
            flags.IsNullable = false;
            flags.IsUnique = true;
            flags.IsPrimary = true;
            flags.IsIndexed = true;
            flags.IsReadOnly = true;
            flags.IsComputed = false;
            return connection.ReadProcedureParameters(catalog, schema, procedure, flags);
        }

        public virtual TableInfo[] GetTableMetadata(string catalog, string schema, string table)
        {
            return this.connection.GetTableSet(catalog, schema, table, false).A();
        }

        public virtual TableInfo[] GetViewMetadata(string catalog, string schema, string view)
        {
            return this.connection.GetViewSet(catalog, schema, view, false).A();
        }

        public virtual string GetDefaultCatalog()
        {
            return this.connection.GetCatalogName();
        }

        public virtual string GetDefaultSchema()
        {
            return this.connection.GetSchemaName();
        }
    }

    /// <summary>
    /// Memoizes column and procedure-parameter lookups per instance, keyed by CacheKeyBuilder.S of
    /// catalog, schema and name. Entries are only ever added, so later changes to the source are
    /// not seen by this instance. Table, view and default lookups still go straight to the
    /// connection.
    /// </summary>
    internal class CachingMetadataProvider : MetadataProvider
    {
        private readonly KeyedMap<string, ColumnCollection> columnCache;

        private readonly KeyedMap<string, SpParameterInfo[]> parameterCache;

        public CachingMetadataProvider(DataConnection connection) : base(connection)
        {
            this.columnCache = new KeyedMap<string, ColumnCollection>();
            this.parameterCache = new KeyedMap<string, SpParameterInfo[]>();
        }

        /// <summary>
        /// A hit returns the ColumnCollection's L() result. A miss fetches from the base, stores
        /// the columns wrapped in a ColumnCollection and returns the fetched array itself.
        /// </summary>
        public override ColumnInfo[] GetColumnMetadata(string catalog, string schema, string table)
        {
            string key = CacheKeyBuilder.S(catalog, schema, table);
            bool flag = this.columnCache.ContainsKey(key);
            ColumnInfo[] result;
            if (flag)
            {
                result = this.columnCache.v(key).L();
            }
            else
            {
                ColumnInfo[] columnMetadata = base.GetColumnMetadata(catalog, schema, table);
                this.columnCache.v(key, new ColumnCollection(columnMetadata));
                result = columnMetadata;
            }
            return result;
        }

        /// <summary>
        /// Whatever the base returns, including null, is stored, and the same stored value is
        /// returned on every later call with that key.
        /// </summary>
        public override SpParameterInfo[] GetProcedureParameterMetadata(string catalog, string schema, string procedure)
        {
            string key = CacheKeyBuilder.S(catalog, schema, procedure);
            bool flag = this.parameterCache.ContainsKey(key);
            SpParameterInfo[] result;
            if (flag)
            {
                result = this.parameterCache.v(key);
            }
            else
            {
                SpParameterInfo[] procedureParameterMetadata = base.GetProcedureParameterMetadata(catalog, schema, procedure);
                this.parameterCache.v(key, procedureParameterMetadata);
                result = procedureParameterMetadata;
            }
            return result;
        }
    }
}
