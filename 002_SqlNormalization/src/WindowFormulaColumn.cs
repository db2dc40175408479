/*
 * Evaluates an analytic window function over rows that are collected first and produced later.
 * ApplyWindowValues runs once per input row. With neither PARTITION nor ORDER it feeds one shared
 * row; with only a partition it groups rows in a NullKeyMap keyed by the partition value and
 * counts them; with an order clause it files rows in a sorted map. ProduceOutputRows then either
 * evaluates the groups or walks the sorted rows through FillFrames, where the nested WindowFrame
 * keeps a ring of accumulator rows that applies ROWS and RANGE bounds and writes each result into
 * the row's cell at GetMinRank(). Columns with the same key signatures can share the table and the
 * map through TryBindSources.
 */
namespace SqlNormalization
{
    internal sealed class WindowFormulaColumn : FunctionContext, IQueryNode, IExpressionBase, IComparableValue
    {
        /// <summary>
        /// Sentinel objects compared by reference. A tables or maps entry holding one of them is
        /// treated as unshared, both in TryBindSources and in ApplyWindowValues.
        /// </summary>
        internal static IScopeTable EmptyIndex = new NullKeyMap(null);

        /// <summary>
        /// Maps each partition key to the first row of that partition, which also carries the
        /// partition's row count.
        /// </summary>
        private IScopeTable partitionTable;

        internal static IBidirectionalMap<IExpressionSeq, IExpressionCollection> EmptyLookupMap = new SortedSearchMap<IExpressionSeq, IExpressionCollection>(null);

        private IExpressionBase partitionExpression;

        /// <summary>
        /// Sorted map from each row's order value to the row. ProduceOutputRows walks its keys and
        /// values in step.
        /// </summary>
        private IBidirectionalMap<IExpressionSeq, IExpressionCollection> orderMap;

        private IExpressionBase orderExpression;

        /// <summary>
        /// Signatures of the ORDER BY and PARTITION BY clauses, set in Evaluate and used as lookup
        /// keys in the shared dictionaries. Each stays empty when its clause is not an
        /// OrderingClause.
        /// </summary>
        private string orderKey = "";

        private string partitionKey = "";

        /// <summary>
        /// The first row seen when there is neither a partition nor an order. Every row's cell is
        /// taken from it.
        /// </summary>
        private IExpressionCollection singleRow;

        /// <summary>
        /// Holds the row last passed to SetCurrent. With a null row, GetSourceValue and
        /// GetRowsForSource read currentRow starting at rowOffset.
        /// </summary>
        private IExpressionCollection currentRow;

        private int rowOffset;

        /// <summary>
        /// Returned by GetCurrentIndex. ProduceOutputRows sets it to 0 while frames are filled and
        /// to GetMinRank() afterwards.
        /// </summary>
        private int currentIndex;

        private int rowNumber;

        private bool rangeMode;

        private ItemCollection<IExpressionCollection> outputRows;

        private int groupStart;

        private int orderIndex;

        /// <summary>
        /// Null unless IGNORE NULLS was given, in which case it holds ignore_nulls = true.
        /// </summary>
        private KeyedMap<string, object> options;

        private WindowFormulaColumn.WindowFrame frame;

        private bool hasOrderClause;

        /// <summary>
        /// Upper-cased names of the ranking and offset functions. RequiresFullPartition compares
        /// the upper-cased function name against this set.
        /// </summary>
        private static System.Collections.Generic.HashSet<string> rankingFunctions = new System.Collections.Generic.HashSet<string>();

        static WindowFormulaColumn()
        {
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.NTileName.ToUpper());
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.RowNumberName.ToUpper());
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.RankName.ToUpper());
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.DenseRankName.ToUpper());
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.PercentRankName.ToUpper());
            WindowFormulaColumn.rankingFunctions.Add(AggregateFunction.LagName.ToUpper());
        }

        public WindowFormulaColumn(EvdeFen.Sql.SqlFormulaColumn column, EvdeFen.Sql.SqlFrameClause frameClause, IExpressionBase parent) : base(column, parent)
        {
            frame = new WindowFormulaColumn.WindowFrame(frameClause, this);
            // Only a non-empty ORDER BY in the OVER clause counts. Evaluate checks this flag when
            // frame options are present.
            hasOrderClause = column.GetOverClause().GetOrderClause() != null && !column.GetOverClause().GetOrderClause().IsEmpty();
            // A call with no parameters is bound to a derived table over the constant true value,
            // so the function still has an argument.
            bool check = column.GetParameters() != null && column.GetParameters().Size() != 0;
            if (!check)
            {
                BindArguments(null, new DerivedTableBase(EvdeFen.Sql.SqlValueExpression.GetTrueValueInstance(), (IExpressionBase)this, ""));
            }

            // options is created only for an analytic column that asks for IGNORE NULLS.
            check = !((object) column is EvdeFen.Sql.SqlAnalyticFormulaColumn) || !((EvdeFen.Sql.SqlAnalyticFormulaColumn) (object) column).IsIgnoreNulls();
            if (!check)
            {
                options = new KeyedMap<string, object>();
                options.v("ignore_nulls", (object) true);
            }
        }

        /// <summary>
        /// Replaces the element at index with value, keeping every other element in its position.
        /// </summary>
        private static void ReplaceAt(IExpressionCollection row, int index, IValueNode value)
        {
            row.RemoveAt(index);
            row.Insert(index, value);
        }

        /// <summary>
        /// Called once for each row fed to an accumulator. The fields are assigned before lw(null);
        /// GetRowNumber, IsRangeMode and GetOrderIndex return number, isRange and order. FillFrames
        /// passes the peer flag as number and the partition size as order.
        /// </summary>
        private void SetCurrent(IExpressionCollection row, IExpressionCollection source, int number, bool isRange, ItemCollection<IExpressionCollection> rows, int start, int order)
        {
            this.gC(source, false);
            currentRow = row;
            rowNumber = number;
            rangeMode = isRange;
            outputRows = rows;
            groupStart = start;
            this.orderIndex = order;
            lw(null);
        }

        /// <summary>
        /// Puts this column first, then the children that partition or order (in their original
        /// order), all ahead of whatever the list already held. Example: list [X] with children [P
        /// partitioned, Y, O ordered] gives [this, P, O, X].
        /// </summary>
        public ItemCollection<IExpressionBase> CollectSourceColumns(ItemCollection<IExpressionBase> columns)
        {
            bool skip = !(columns == null);
            if (!skip)
            {
                columns = new ItemCollection<IExpressionBase>();
            }

            columns.Insert(0, this);
            int index = 1;
            ItemEnumerator<IOperand> children = this.GetChildRows().GetItemEnumerator();

            try
            {
                while (children.MoveNext())
                {
                    IExpressionBase child = children.Current;
                    // Children that neither order nor partition are left out.
                    skip = !child.HasOrderSpecs() && !child.IsPartitioned();
                    if (!skip)
                    {
                        continue;
                    }

                    columns.Insert(index++, child);
                }
            }
            finally
            {
                skip = children == null;
                if (!skip)
                {
                    ((System.IDisposable) children).Dispose();
                }
            }

            return columns;
        }

        public IValueNode EvaluateAt(IExpressionCollection row, IExpressionCollection source, int index)
        {
            // The index is stored for GetCurrentIndex and passed to lk before source is handed to
            // gC and row is evaluated.
            this.currentIndex = index;
            lk(index);
            this.gC(source, true);
            return lw(row);
        }

        protected override int GetCurrentIndex()
        {
            return currentIndex;
        }

        protected override WindowFunctionBase2 CreateColumnAccessor(IOperand operand, IQueryContext context)
        {
            EvdeFen.Sql.MetaInfo info = operand.GetMetaInfo(-1, 0);
            // Picks the accumulator by function name, ignoring case. The rank and dense rank names
            // share FlaggedAccessor, told apart by its last argument (true for dense rank). Row
            // number, ntile, percent rank and lag each get their own accessor, and any other name
            // uses the base one.
            bool other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.RankName);
            if (!other)
            {
                return (WindowFunctionBase2) new FlaggedAccessor(this, info, context, false);
            }

            other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.DenseRankName);
            if (!other)
            {
                return (WindowFunctionBase2) new FlaggedAccessor(this, info, context, true);
            }

            other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.RowNumberName);
            if (!other)
            {
                return (WindowFunctionBase2) new NullableAccessor(this, info, context);
            }

            other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.NTileName);
            if (!other)
            {
                return (WindowFunctionBase2) new NtileFunction(this, info, context);
            }

            other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.PercentRankName);
            if (!other)
            {
                return (WindowFunctionBase2) new DefaultValueAccessor(this, info, context);
            }

            other = !StringComparisons.EqualsIgnoreCase(XZ(), AggregateFunction.LagName);
            if (!other)
            {
                return (WindowFunctionBase2) new LagFunction(this, info, context);
            }

            return base.CreateColumnAccessor(operand, context);
        }

        /// <summary>
        /// Decides whether this column can reuse a partition table and sorted map published under
        /// its signatures. Returns true only when a non-sentinel map exists for orderKey and, in
        /// addition, there is either no partition or a non-sentinel table for partitionKey. A
        /// column without ORDER BY never binds. A shared table is adopted even if no map is found
        /// and the result is false.
        /// </summary>
        public bool TryBindSources(KeyedMap<string, IScopeTable> tables, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> maps)
        {
            bool bound = partitionExpression == null;
            bool skip = partitionExpression == null || !tables.ContainsKey(partitionKey);
            if (!skip)
            {
                IScopeTable table = tables.v(partitionKey);
                skip = object.ReferenceEquals(table, EmptyIndex);
                if (!skip)
                {
                    // A partitioned column without ORDER BY stops here, because a shared table
                    // alone never binds it.
                    skip = !(orderExpression == null);
                    if (!skip)
                    {
                        return false;
                    }

                    partitionTable = table;
                    bound = true;
                }
            }

            skip = orderExpression == null || !maps.ContainsKey(orderKey);
            if (!skip)
            {
                IBidirectionalMap<IExpressionSeq, IExpressionCollection> map = maps.v(orderKey);
                skip = object.ReferenceEquals(map, EmptyLookupMap);
                if (!skip)
                {
                    orderMap = map;
                    return bound;
                }
            }

            return false;
        }

        public void ApplyWindowValues(IExpressionCollection row, int order, KeyedMap<string, IScopeTable> tables, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> maps)
        {
            // No PARTITION BY and no ORDER BY means the whole input is one group. The first row
            // becomes singleRow, every row is fed into its accumulators, and each row takes the
            // cell found in singleRow at GetMinRank().
            bool skip = this.partitionExpression != null || orderExpression != null;
            if (!skip)
            {
                A();
                skip = !(singleRow == null);
                if (!skip)
                {
                    singleRow = row;
                }

                SetCurrent(row, singleRow, 0, false, null, 0, order);
                WindowFormulaColumn.ReplaceAt(row, GetMinRank(), singleRow.@is(GetMinRank()));
                return;
            }

            skip = this.partitionExpression == null;
            if (!skip)
            {
                bool noOrder = orderExpression == null;
                // The partition step is skipped only when there is an order and a non-sentinel
                // table was published under partitionKey. In that case the table came from
                // TryBindSources.
                bool unshared = !tables.ContainsKey(partitionKey) || object.ReferenceEquals(tables.v(partitionKey), EmptyIndex);
                skip = !noOrder && !unshared;
                if (!skip)
                {
                    A();
                    IExpressionVector key = (IExpressionVector) this.partitionExpression.EvaluateValue(row);
                    key.lp(true);
                    // Each partition is represented by its first row. A new key stores this row
                    // with its counter set to 0, and later rows of the partition find it.
                    IExpressionCollection group = partitionTable.FindValue(key);
                    skip = !(group == null);
                    if (!skip)
                    {
                        row.lN(0);
                        partitionTable.AddIfAbsent(key, (IExpressionChain) row);
                        // Without ORDER BY, rows are fed right away. A partition's first row is
                        // its own source, with the range flag set. Later rows feed the group row
                        // and take its cell, so every row of the partition holds that cell.
                        skip = !noOrder;
                        if (!skip)
                        {
                            SetCurrent(row, row, 0, true, null, 0, order);
                        }

                        group = row;
                    }
                    else
                    {
                        skip = !noOrder;
                        if (!skip)
                        {
                            SetCurrent(row, group, 0, false, null, 0, order);
                            WindowFormulaColumn.ReplaceAt(row, GetMinRank(), group.@is(GetMinRank()));
                        }
                    }

                    // Counts rows on the group row. After all input, group.iw() is the partition's
                    // row count, which FillFrames reads as the partition size. Example: three rows
                    // with the same key leave the counter at 3.
                    group.lN(group.iw() + 1);
                }
            }

            // Rows go into the sorted map unless another column published a non-sentinel map under
            // orderKey.
            skip = orderExpression == null || maps.ContainsKey(orderKey) && !object.ReferenceEquals(maps.v(orderKey), EmptyLookupMap);
            if (!skip)
            {
                IExpressionSeq orderValue = (IExpressionSeq) this.orderExpression.EvaluateValue(row);
                orderValue.lp(false);
                orderMap.oX(orderValue, row);
            }
        }

        /// <summary>
        /// Runs once all rows have been applied. Without ORDER BY it evaluates singleRow or every
        /// partition's group row and returns null. With ORDER BY it returns the rows in sorted
        /// order, each holding its window result.
        /// </summary>
        public ItemCollection<IExpressionCollection> ProduceOutputRows(IQueryContext context, int limit, KeyedMap<string, IScopeTable> tables, KeyedMap<string, IBidirectionalMap<IExpressionSeq, IExpressionCollection>> maps)
        {
            A();
            bool sharedTable = tables.ContainsKey(partitionKey);
            bool skip = !sharedTable;
            if (!skip)
            {
                // Overwrites an existing entry with this column's table, so TryBindSources in
                // other columns finds it.
                tables.v(partitionKey, partitionTable);
            }

            skip = !(orderExpression == null);
            if (!skip)
            {
                bool hasPartition = !(this.partitionExpression == null);
                if (!hasPartition)
                {
                    // Only singleRow is evaluated; every other row holds its cell.
                    EvaluateValue(singleRow);
                    return null;
                }

                System.Collections.Generic.IEnumerator<IExpressionChain> groups = ((System.Collections.Generic.IEnumerator<IExpressionChain>) partitionTable.ro().GetEnumerator());
                try
                {
                    while (groups.MoveNext())
                    {
                        IExpressionChain group = (IExpressionChain) groups.Current;
                        EvaluateValue(group);
                    }
                }
                finally
                {
                    hasPartition = groups == null;
                    if (!hasPartition)
                    {
                        groups.Dispose();
                    }
                }

                // A published table is kept; an unpublished one is cleared after use.
                skip = sharedTable;
                if (!skip)
                {
                    partitionTable.Clear();
                }

                return null;
            }

            bool sharedMap = maps.ContainsKey(orderKey);
            skip = !sharedMap;
            if (!skip)
            {
                maps.v(orderKey, orderMap);
            }

            this.currentIndex = 0;
            // W() picks the mode. When false, FillFrames applies frames in one pass. When true, it
            // records a peer flag per row and runs a second pass per partition. The whole sorted
            // map is walked from position 0, with its size as the group size.
            ItemCollection<IExpressionCollection> result = FillFrames(!W(), orderMap.GetKeyCollection(), orderMap.GetValueCollection(), new ItemCollection<IExpressionCollection>(), 0, orderMap.GetKeyCollection().Count, W() ? new ItemCollection<int>() : null, this.partitionExpression, context, limit);
            this.currentIndex = GetMinRank();
            skip = sharedMap;
            if (!skip)
            {
                orderMap.Clear();
            }

            return result;
        }

        /// <summary>
        /// Walks rows in order with their order keys and feeds each row into the frame
        /// accumulators. In direct mode it moves the frame and emits each row's value as it goes.
        /// Otherwise it only collects each partition's rows in pending and recurses on them in
        /// direct mode with keys null, reusing the peer flags recorded here. In that recursion
        /// result is pending itself, so no row is added twice. start is the position of source's
        /// first row within peerFlags.
        /// </summary>
        private ItemCollection<IExpressionCollection> FillFrames(bool direct, System.Collections.Generic.ICollection<IExpressionSeq> orderKeys, System.Collections.Generic.ICollection<IExpressionCollection> source, ItemCollection<IExpressionCollection> result, int start, int groupSize, ItemCollection<int> peerFlags, IExpressionBase partition, IQueryContext context, int limit)
        {
            IExpressionCollection lastGroup = null;
            IExpressionSeq lastKey = null;
            int currentGroupSize = groupSize;
            int groupOffset = start;
            ItemCollection<IExpressionCollection> pending = direct ? null : new ItemCollection<IExpressionCollection>();
            System.Collections.Generic.IEnumerator<IExpressionSeq> keys = orderKeys != null ? orderKeys.GetEnumerator() : null;
            int index = 0;
            bool firstInGroup = true;
            bool limitReached = false;
            System.Collections.Generic.IEnumerator<IExpressionCollection> rows = source.GetEnumerator();

            // limitReached is set only when a new partition starts. The row that starts it is
            // still processed before the loop stops.
            while (rows.MoveNext() && (keys == null || keys.MoveNext()) && !limitReached)
            {
                IExpressionCollection row = rows.Current;
                // Copies the row's cell at GetMinRank() into the frame's staged row, which serves
                // as the template when the ring grows.
                frame.StageRow(row, GetMinRank());
                if (!object.ReferenceEquals(result, source))
                {
                    result.Add(row);
                }

                int peer;
                if (keys != null)
                {
                    IExpressionSeq key = keys.Current;
                    // peer is 1 for a new ordering value and 0 for a row tied with the previous
                    // one. ROWS frames and the first row always count as new. RANGE frames compare
                    // with lastKey through gs, so tied rows share one frame position.
                    if (lastKey == null || frame.IsRowsFrame())
                    {
                        lastKey = key;
                        peer = 1;
                    }
                    else
                    {
                        key.lp(true);
                        try
                        {
                            peer = key.gs(lastKey, context);
                            if (peer != 0)
                            {
                                lastKey = key;
                            }
                        }
                        finally
                        {
                            key.lp(false);
                        }
                    }

                    if (peerFlags != null)
                    {
                        peerFlags.Add(peer);
                    }
                }
                else
                {
                    // In the second pass, the flag recorded for this row during the first pass is
                    // read at start + index.
                    peer = peerFlags.ItemAt(start + index);
                }

                // Only a row that starts a new ordering value looks up its partition and moves the
                // frame. Tied rows stay in the previous row's partition and frame position.
                if (peer != 0)
                {
                    if (partition != null)
                    {
                        IExpressionVector partitionValue = (IExpressionVector) partition.EvaluateValue(row);
                        partitionValue.lp(true);
                        IExpressionCollection group = partitionTable.FindValue(partitionValue);
                        // A partition change is detected only by comparing with the previous row's
                        // group, so a partition's rows are expected to be consecutive in sorted
                        // order. The finished partition's pending rows get their second pass here,
                        // and groupOffset moves past that partition.
                        if (!object.ReferenceEquals(group, lastGroup))
                        {
                            if (!direct && pending.GetCount() > 0)
                            {
                                FillFrames(true, null, pending, pending, index - pending.GetCount(), pending.GetCount(), peerFlags, null, context, int.MaxValue);
                                pending.Clear();
                                groupOffset += currentGroupSize;
                            }

                            firstInGroup = true;
                            limitReached = result.GetCount() >= limit;
                            lastGroup = group;
                            // The row count gathered by ApplyWindowValues sizes the frame for this
                            // partition.
                            currentGroupSize = group.iw();
                        }
                    }

                    if (direct)
                    {
                        // Resets the frame on a partition's first row, then advances it by one
                        // position.
                        frame.AdvanceFrame(firstInGroup, currentGroupSize);
                    }
                }

                if (!direct)
                {
                    pending.Add(row);
                }
                else
                {
                    // Feeds this row into every accumulator slot of the ring, passing the peer
                    // flag, first-in-group flag, result so far, partition offset and partition
                    // size.
                    ItemEnumerator<IExpressionCollection> frameRows = frame.GetRowBuffer().GetItemEnumerator();
                    try
                    {
                        while (frameRows.MoveNext())
                        {
                            IExpressionCollection frameRow = frameRows.Current;
                            SetCurrent(row, frameRow, peer, firstInGroup, result, groupOffset, currentGroupSize);
                        }
                    }
                    finally
                    {
                        bool noRows = frameRows == null;
                        if (!noRows)
                        {
                            ((System.IDisposable) frameRows).Dispose();
                        }
                    }

                    // Writes the value into the row now, or queues the row until enough following
                    // positions have been seen.
                    frame.EmitRow(row);
                    firstInGroup = false;
                }

                index++;
            }

            // The last partition's pending rows get their second pass. In direct mode, the frame's
            // queued rows are written out instead.
            if (!direct)
            {
                FillFrames(true, null, pending, pending, index - pending.GetCount(), pending.GetCount(), peerFlags, null, context, int.MaxValue);
            }
            else
            {
                frame.FlushRows();
            }

            return result;
        }

        public bool RequiresFullPartition()
        {
            // True when the function name is in rankingFunctions, or when the frame is not the
            // running frame reported by IsUnboundedFrame.
            return WindowFormulaColumn.rankingFunctions.Contains(XZ().ToUpper()) || !frame.IsUnboundedFrame();
        }

        public string GetOrderKeyName()
        {
            // Returns partitionKey, the partition signature set in Evaluate.
            return partitionKey;
        }

        public string GetPartitionKeyName()
        {
            // Returns orderKey, the order signature set in Evaluate.
            return orderKey;
        }

        public void ClearBuffers()
        {
            // Empties the table and the sorted map when present, whether they are owned or
            // adopted.
            bool empty = partitionTable == null;
            if (!empty)
            {
                partitionTable.Clear();
            }

            empty = orderMap == null;
            if (!empty)
            {
                orderMap.Clear();
            }
        }

        public override ItemCollection<IOperand> GetChildRows()
        {
            ItemCollection<IOperand> result = base.GetChildRows();
            return (ItemCollection<IOperand>) result;
        }

        public override void Evaluate(IQueryContext context)
        {
            // After base evaluation, sorts the keys from n() into a partition item and an order
            // item. Each gets a fresh table or map plus its signature, and is bound as an operand.
            // Items that neither partition nor order are skipped, and among several items of one
            // kind the last wins.
            base.Evaluate(context);
            ItemCollection<IOperand> keys = n();
            bool skip = keys == null;
            if (!skip)
            {
                // The loop runs over a copy because its body calls BindArguments.
                ItemCollection<IOperand> copy = new ItemCollection<IOperand>();
                copy.AddAll((System.Collections.Generic.ICollection<IOperand>) keys);
                ItemEnumerator<IOperand> items = copy.GetItemEnumerator();
                try
                {
                    while (items.MoveNext())
                    {
                        IOperand item = items.Current;
                        skip = !item.IsPartitioned();
                        if (!skip)
                        {
                            partitionTable = new NullKeyMap(context);
                            partitionExpression = item;
                            skip = !(item is OrderingClause);
                            if (!skip)
                            {
                                partitionKey = ((OrderingClause) item).GetKeySignature();
                            }
                        }
                        else
                        {
                            skip = !item.HasOrderSpecs();
                            if (!skip)
                            {
                                orderMap = new SortedSearchMap<IExpressionSeq, IExpressionCollection>(context);
                                orderExpression = item;
                                skip = !(item is OrderingClause);
                                if (!skip)
                                {
                                    orderKey = ((OrderingClause) item).GetSpecSignature();
                                }
                            }
                            else
                            {
                                continue;
                            }
                        }

                        BindArguments(item, null);
                    }
                }
                finally
                {
                    skip = items == null;
                    if (!skip)
                    {
                        ((System.IDisposable) items).Dispose();
                    }
                }
            }

            // Frame options given without ORDER BY are passed, with the function name, to
            // WindowFunctionBase2.e.
            skip = !frame.HasFrameOptions() || hasOrderClause;
            if (!skip)
            {
                WindowFunctionBase2.e(XZ());
            }

            this.L(partitionExpression, orderExpression, frame.HasFrameOptions());
            f();
        }

        protected override ItemCollection<IValueNode> GetRowsForSource(IExpressionCollection row)
        {
            ItemCollection<IValueNode> values;
            // A non-null row goes to the base method. With a null row, values come from
            // currentRow, one per item in n(), starting right after rowOffset. Example: rowOffset
            // 3 with two items reads positions 4 and 5. Returns null when n() is null.
            bool hasRow = row == null;
            if (!hasRow)
            {
                return base.GetRowsForSource(row);
            }

            values = null;
            hasRow = n() == null;
            if (!hasRow)
            {
                values = new ItemCollection<IValueNode>();
                int position = rowOffset + 1;
                int count = 0;
                while (count < n().GetCount())
                {
                    values.Add(currentRow.@is(position));
                    count++;
                    position++;
                }
            }

            return values;
        }

        protected override IValueNode GetSourceValue(IExpressionCollection row)
        {
            // A null row stands for the row stored by SetCurrent, whose own value sits at
            // rowOffset.
            return row == null ? currentRow.@is(rowOffset) : base.GetSourceValue(row);
        }

        public int GetRowNumber()
        {
            return rowNumber;
        }

        public bool IsRangeMode()
        {
            return rangeMode;
        }

        public int GetOrderIndex()
        {
            return orderIndex;
        }

        public void SetRowOffset(int offset)
        {
            // rowOffset sets where GetSourceValue and GetRowsForSource read in currentRow.
            rowOffset = offset;
        }

        public override bool AllowsDistinct()
        {
            return false;
        }

        public override bool RequiresOrdering()
        {
            return false;
        }

        public override bool IsWindowFunction()
        {
            return true;
        }

        public KeyedMap<string, object> GetOptions()
        {
            return options;
        }

        /// <summary>
        /// Applies ROWS and RANGE frame bounds through a ring of accumulator rows. Each frame
        /// position starts a window in one ring slot, FillFrames feeds every row into all slots,
        /// and the slot that has spanned windowSize positions supplies the value. Without a
        /// FOLLOWING bound, rows are written at once. Otherwise they are queued by position and
        /// written once that many later positions have been seen, and any left over are written in
        /// FlushRows.
        /// </summary>
        private sealed class WindowFrame
        {
            private bool isRows;

            private EvdeFen.Sql.WinFrameOption startOption;

            private EvdeFen.Sql.WinFrameOption endOption;

            /// <summary>
            /// Single-element template holding the current row's cell and counter. New ring slots
            /// are made from it with iD().
            /// </summary>
            private readonly IExpressionCollection stagedRow;

            /// <summary>
            /// Position of the accumulator cell in each ring row. It stays 0, matching the single
            /// element of stagedRow.
            /// </summary>
            private int cellIndex;

            /// <summary>
            /// Positions one window spans in the current partition: effectivePreceding +
            /// effectiveFollowing + 1.
            /// </summary>
            private int windowSize;

            /// <summary>
            /// Number of ring slots in use: the smaller of frameSize and partitionSize.
            /// </summary>
            private int ringSize;

            private int partitionSize;

            private readonly FunctionContext owner;

            private readonly ItemCollection<IExpressionCollection> rows = new ItemCollection<IExpressionCollection>();

            /// <summary>
            /// InitializeBounds overwrites these in the constructor; there, 1073741822 marks an
            /// unbounded side.
            /// </summary>
            private int preceding = 1073741823;

            private int following = 0;

            private int effectiveFollowing = 0;

            private int effectivePreceding = 0;

            /// <summary>
            /// Frame position within the partition. It is -1 before the first row, and in RANGE
            /// mode tied rows share one position.
            /// </summary>
            private int position = -1;

            private int frameSize = 1073741823;

            /// <summary>
            /// Set by each AdvanceFrame, so the next EmitRow opens a new pending group. Tied rows
            /// emitted without an advance join the current group.
            /// </summary>
            private bool newGroup = true;

            /// <summary>
            /// One group per frame position, holding rows that still wait for their value while
            /// FOLLOWING positions are outstanding.
            /// </summary>
            private readonly WindowFormulaColumn.WindowFrame.FrameGroupQueue pendingGroups = new WindowFormulaColumn.WindowFrame.FrameGroupQueue();

            /// <summary>
            /// 1073741822 is the largest bound. With both sides at that value, frameSize is 2 *
            /// 1073741822 + 1 = 2147483645, which still fits in an int.
            /// </summary>
            private static string boundaryMessage = "Boundary value should be a positive number of the integer type in the range 1-" + 1073741822;

            private sealed class RowQueue
            {
                internal void AddRow(IExpressionCollection row)
                {
                    queue.Enqueue(row);
                }

                internal IExpressionCollection TakeRow()
                {
                    // Returns null once the queue is empty, which ends the drain loops in EmitRow
                    // and FlushRows.
                    return queue.Count > 0 ? queue.Dequeue() : null;
                }

                private System.Collections.Generic.Queue<IExpressionCollection> queue = new System.Collections.Generic.Queue<IExpressionCollection>();
            }

            /// <summary>
            /// FIFO of row groups. StartGroup enqueues a new group and makes it current.
            /// DequeueGroup takes the oldest group and throws when the queue is empty, as
            /// Queue&lt;T&gt;.Dequeue does.
            /// </summary>
            private sealed class FrameGroupQueue : System.Collections.Generic.Queue<WindowFormulaColumn.WindowFrame.RowQueue>
            {
                private WindowFormulaColumn.WindowFrame.RowQueue current;

                internal WindowFormulaColumn.WindowFrame.RowQueue StartGroup()
                {
                    current = new WindowFormulaColumn.WindowFrame.RowQueue();
                    Enqueue(current);
                    return current;
                }

                internal WindowFormulaColumn.WindowFrame.RowQueue GetCurrentGroup()
                {
                    return current;
                }

                internal WindowFormulaColumn.WindowFrame.RowQueue DequeueGroup()
                {
                    return Dequeue();
                }

                internal bool IsEmpty2()
                {
                    return Count == 0;
                }
            }

            internal WindowFrame(EvdeFen.Sql.SqlFrameClause clause, FunctionContext frameOwner)
            {
                // Without a clause the frame is RANGE with no options, which InitializeBounds
                // turns into unbounded preceding through the current row.
                bool noClause = clause == null;
                if (!noClause)
                {
                    isRows = ((object) clause.GetType()).Equals((object) EvdeFen.Sql.WinFrameType.ROWS);
                    startOption = clause.GetStartOption();
                    endOption = clause.GetEndOption();
                }

                owner = frameOwner;
                cellIndex = 0;
                stagedRow = new RowBase(0);
                InitializeBounds();
            }

            private System.Exception CreateBoundaryException()
            {
                return DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.STMT, WindowFormulaColumn.WindowFrame.boundaryMessage));
            }

            private int ParseBoundary(EvdeFen.Sql.SqlExpression expression)
            {
                // Reads a numeric bound, such as the 3 in 3 PRECEDING. A parameter must pass the
                // data type check and hold a boxed int. A literal is evaluated and read as an int,
                // with -1 as the fallback. Any other expression, or any result outside 1 to
                // 1073741822, throws the boundary error, so 0 and negative bounds are rejected.
                bool valid = (object) expression is EvdeFen.Sql.SqlValueExpression;
                if (!valid)
                {
                    throw this.CreateBoundaryException();
                }

                EvdeFen.Sql.SqlValueExpression valueExpression = (EvdeFen.Sql.SqlValueExpression) (object) expression;
                int boundary;
                valid = !valueExpression.IsParameter();
                if (!valid)
                {
                    valid = valueExpression.GetParameterDataType() == 11;
                    if (!valid)
                    {
                        throw this.CreateBoundaryException();
                    }

                    object parameterValue = ((EvdeFen.Sql.SqlValueExpression) (object) expression).GetParameterValue();
                    valid = parameterValue is int;
                    if (!valid)
                    {
                        throw this.CreateBoundaryException();
                    }

                    boundary = (int) parameterValue;
                }
                else
                {
                    EvdeFen.Sql.SqlValue value = expression.Evaluate();
                    valid = !(value == null);
                    if (!valid)
                    {
                        throw this.CreateBoundaryException();
                    }

                    boundary = value.GetValueAsInt(-1);
                }

                valid = boundary > 0 && !(boundary > 1073741822);
                if (!valid)
                {
                    throw this.CreateBoundaryException();
                }

                return boundary;
            }

            private void InitializeBounds()
            {
                // Missing or unbounded sides become 1073741822, CURRENT ROW becomes 0, and a
                // number is parsed. Example: ROWS BETWEEN 2 PRECEDING AND 1 FOLLOWING gives
                // preceding 2, following 1 and frameSize 4. With no options, preceding is
                // 1073741822 and following is 0.
                preceding = startOption == null || ((object) startOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.UNBOUNDED_PRECEDING) ? 1073741822 : ((object) startOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.CURRENT_ROW) ? 0 : ParseBoundary(startOption.GetExpr());
                following = endOption == null || ((object) endOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.CURRENT_ROW) ? 0 : ((object) endOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.UNBOUNDED_FOLLOWING) ? 1073741822 : ParseBoundary(endOption.GetExpr());
                frameSize = preceding + following + 1;
                partitionSize = frameSize;
                windowSize = partitionSize;
            }

            private void ResizePartition(int size)
            {
                // Clamps both bounds to the partition size. Example: size 10 with preceding 2 and
                // following 1 gives windowSize 4 and ringSize 4. Size 10 with unbounded preceding
                // gives effectivePreceding 10, windowSize 11 and ringSize 10.
                partitionSize = size;
                effectiveFollowing = System.Math.Min(partitionSize, following);
                effectivePreceding = System.Math.Min(partitionSize, preceding);
                windowSize = effectiveFollowing + effectivePreceding + 1;
                ringSize = System.Math.Min(frameSize, partitionSize);
            }

            private void ResetPartition(int size)
            {
                // The previous partition's queued rows are written out before the ring is resized
                // and emptied for a partition of size rows.
                FlushRows();
                position = -1;
                ResizePartition(size);
                rows.Clear();
            }

            private bool IsWindowOverPartition()
            {
                // Since windowSize is effectivePreceding + effectiveFollowing + 1, this holds
                // exactly when preceding reaches the partition size, so slot 0 covers the whole
                // running window. With partitionSize 0 it is always true, so the modulo by a zero
                // ringSize below is never reached.
                return windowSize > partitionSize + effectiveFollowing;
            }

            private int GetCurrentSlot()
            {
                // The slot whose window started windowSize - 1 positions ago. Example: windowSize
                // 4, ringSize 4 and position 5 give (5 - 3) % 4 = 2. Until a full window has
                // passed, the result is slot 0.
                return IsWindowOverPartition() ? 0 : System.Math.Max(0, position - windowSize + 1) % ringSize;
            }

            private int GetPreviousSlot()
            {
                // The slot read at the previous position, or -1 if none. Position 0 gives Max(-1,
                // -4) % 4 = -1, since the C# remainder keeps the sign. Position 5 with windowSize
                // 4 gives 1.
                return IsWindowOverPartition() ? -1 : System.Math.Max(-1, position - windowSize) % ringSize;
            }

            public bool IsRowsFrame()
            {
                return isRows;
            }

            public bool HasFrameOptions()
            {
                return startOption != null || endOption != null;
            }

            public void StageRow(IExpressionCollection row, int index)
            {
                // The same staged row is reused each time. Its counter is copied from row, and its
                // only element is row's cell at index.
                stagedRow.Clear();
                stagedRow.lN(row.iw());
                stagedRow.Add(row.@is(index));
            }

            public void AdvanceFrame(bool firstInGroup, int groupSize)
            {
                // Moves the frame to the next position, starting a new partition of groupSize rows
                // on the partition's first row. The ring grows from the staged row until it holds
                // both the current slot and the filled count. When owner.u() is true, each slot is
                // replaced through L() and evaluated. At position 0 every slot receives Q(); after
                // that, only the slot read at the previous position does. Each slot is then
                // written back.
                bool skip = !firstInGroup;
                if (!skip)
                {
                    ResetPartition(groupSize);
                }

                position++;
                newGroup = true;
                // filled counts positions already in the window, capped at effectivePreceding +
                // effectiveFollowing. It is 0 at the first position, or when one slot covers the
                // partition. Example: position 5 with bounds 2 and 1 gives Min(5, 3) = 3, so slots
                // 0 to 3 must exist.
                int filled = position > 0 && !IsWindowOverPartition() ? System.Math.Min(position, effectiveFollowing + effectivePreceding) : 0;
                int current = GetCurrentSlot();
                int previous = GetPreviousSlot();
                while (System.Math.Max(current, filled) >= rows.GetCount())
                {
                    rows.Add(stagedRow.iD());
                }

                int index = 0;
                while (index < rows.GetCount())
                {
                    IExpressionCollection frameRow = rows.ItemAt(index);
                    AccumulatorBase cell = (AccumulatorBase) frameRow.@is(cellIndex);
                    skip = !owner.u();
                    if (!skip)
                    {
                        cell = cell.L();
                        owner.EvaluateValue(frameRow);
                    }

                    skip = position != 0 && !(index == previous);
                    if (!skip)
                    {
                        cell.Q();
                    }

                    WindowFormulaColumn.ReplaceAt(frameRow, cellIndex, cell);
                    index++;
                }
            }

            private AccumulatorBase GetCurrentCell()
            {
                // Reads the current slot's accumulator. It goes through L() when owner.u() is
                // false and is used as is otherwise.
                int slot = GetCurrentSlot();
                IExpressionCollection frameRow = rows.ItemAt(slot);
                AccumulatorBase cell = (AccumulatorBase) frameRow.@is(cellIndex);
                AccumulatorBase result;
                bool shared = owner.u();
                if (!shared)
                {
                    result = cell.L();
                }
                else
                {
                    result = cell;
                }

                return result;
            }

            public void EmitRow(IExpressionCollection row)
            {
                AccumulatorBase cell = GetCurrentCell();
                // With no FOLLOWING bound, the row takes the current cell at once. Otherwise rows
                // are queued in one group per position, and once following groups are waiting, the
                // oldest group takes the current cell. Example: with following 1, position 0
                // queues r0; at position 1 one group is already waiting, so r1 is queued and r0
                // gets the cell whose window runs to position 1.
                bool deferred = following > 0;
                if (!deferred)
                {
                    WindowFormulaColumn.ReplaceAt(row, owner.GetMinRank(), cell);
                    return;
                }

                WindowFormulaColumn.WindowFrame.RowQueue group;
                bool keep;
                deferred = !newGroup;
                if (!deferred)
                {
                    newGroup = false;
                    keep = pendingGroups.Count < following;
                    group = pendingGroups.StartGroup();
                }
                else
                {
                    // A tied row in RANGE mode joins its position's group and never triggers a
                    // dequeue.
                    keep = true;
                    group = pendingGroups.GetCurrentGroup();
                }

                group.AddRow(row);
                if (!keep)
                {
                    group = pendingGroups.DequeueGroup();
                    while (group != null && (row = group.TakeRow()) != null)
                    {
                        WindowFormulaColumn.ReplaceAt(row, owner.GetMinRank(), cell);
                    }
                }
            }

            public void FlushRows()
            {
                IExpressionCollection pendingRow;
                // Ends a partition. When owner.u() is true, every ring row is evaluated. Queued
                // groups are then drained by stepping position past the last row, so each takes
                // the slot of a later window. RANGE frames first resize the partition to position
                // + 1, the count of distinct positions seen, since tied rows share one position.
                bool skip = !owner.u();
                if (!skip)
                {
                    ItemEnumerator<IExpressionCollection> frameRows = rows.GetItemEnumerator();
                    try
                    {
                        while (frameRows.MoveNext())
                        {
                            IExpressionCollection frameRow = frameRows.Current;
                            owner.EvaluateValue(frameRow);
                        }
                    }
                    finally
                    {
                        skip = frameRows == null;
                        if (!skip)
                        {
                            ((System.IDisposable) frameRows).Dispose();
                        }
                    }
                }

                skip = pendingGroups.IsEmpty2();
                if (!skip)
                {
                    skip = IsRowsFrame();
                    if (!skip)
                    {
                        ResizePartition(position + 1);
                    }

                    while (!pendingGroups.IsEmpty2())
                    {
                        position++;
                        AccumulatorBase cell = GetCurrentCell();
                        WindowFormulaColumn.WindowFrame.RowQueue group = pendingGroups.DequeueGroup();
                        while (group != null && (pendingRow = group.TakeRow()) != null)
                        {
                            WindowFormulaColumn.ReplaceAt(pendingRow, owner.GetMinRank(), cell);
                        }
                    }
                }
            }

            public bool IsUnboundedFrame()
            {
                // True when there is no frame clause, and for a RANGE frame running from UNBOUNDED
                // PRECEDING to CURRENT ROW.
                return startOption == null || !IsRowsFrame() && ((object) startOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.UNBOUNDED_PRECEDING) && ((object) endOption.GetType()).Equals((object) EvdeFen.Sql.WinFrameOptionType.CURRENT_ROW);
            }

            public ItemCollection<IExpressionCollection> GetRowBuffer()
            {
                // Returns the rows field itself, which is the live ring list. FillFrames feeds
                // each row into every entry of it.
                ItemCollection<IExpressionCollection> result = rows;
                return (ItemCollection<IExpressionCollection>) result;
            }
        }
    }
}
