Imports pRoMiSe.Bo.BackOffice
Imports POSDBSQLFront
Imports BackOfficeClass
Imports PreGenDataSQL
Imports CostingClass
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class GenReports

    ''' <summary>
    ''' Builds the history of table moves, order moves and order deletions for the shops in
    ''' groupOfShopID over the sale-date range. groupOfShopID is a comma list pasted into IN
    ''' clauses. Every MySQL work table name ends in posComID, so runs for different computers use
    ''' separate tables. With isForSummaryData False it returns one row per event, with source and
    ''' target receipt details. With True it returns counts per shop and front function, and it also
    ''' fills dtFrontFunctionColumn and dtShopData.
    ''' </summary>
    Public Function CreateAllHistoryOfOrderReport(ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, _
                                                  ByVal startSaleDate As String, ByVal endSaleDate As String, _
                                                  ByVal fSystemType As Integer, ByVal posComID As Integer, _
                                                  ByVal viewMoveTable As Boolean, ByVal viewMoveOrder As Boolean, _
                                                  ByVal viewDeleteOrder As Boolean, ByVal LangID As Integer, _
                                                  ByVal isForSummaryData As Boolean, _
                                                  ByRef dtShopData As DataTable, _
                                                  ByRef dtFrontFunctionColumn As DataTable, _
                                                  ByRef displayDetailForChangeCombineTable As Boolean, _
                                                  ByRef displayDataType() As Boolean) As DataTable
        Dim dt As DataTable
        ' Grows by one comma-separated id list for each enabled section, in the order move table,
        ' move order, delete order. The summary branch turns these lists into report columns.
        Dim frontFunctionIdList(-1) As String
        Dim cmdText As String = ""
        ' Condition text shared by several steps. For the history sections it holds the
        ' source-or-target join rule; in the receipt step it holds the DocumentType computer
        ' filter.
        Dim computerNameCondition As String
        ' Holds an id list for a single query. In the receipt step it is reused for
        ' TransactionStatusID values.
        Dim frontFunctionIdStr As String
        Dim frontFunctionName As String
        ' Label of the current stage. The Catch writes it into the error log so a failure can be
        ' placed.
        Dim tmpStr As String = ""
        ' Extra select columns that depend on which optional history columns exist. The move-order
        ' section appends to it with &=, while the delete section replaces it with =, so the order
        ' of the sections matters.
        Dim orderConditionStr As String = ""
        Try
            ReDim frontFunctionIdList(-1)
            Dim saleDateStr As String = ""
            ' startSaleDate and endSaleDate are concatenated straight into the SQL, so they must
            ' already be valid SQL expressions; an empty string drops that bound. The start is
            ' inclusive and the end exclusive, so the first of one month to the first of the next
            ' covers exactly that month.
            If startSaleDate <> "" Then
                saleDateStr = " AND SaleDate >= " & startSaleDate & " "
            End If
            If endSaleDate <> "" Then
                saleDateStr &= " AND SaleDate < " & endSaleDate & " "
            End If
            ' The returned flag, also handed back through the ByRef parameter, decides which front
            ' function ids the move-table section reads and whether its second pass runs.
            ' displayDataType goes into the same call and is read later by the pay-type step.
            displayDetailForChangeCombineTable = ShowDetailForChangeCombineInHistoryOfOrderReport(objCnn, groupOfShopID, displayDataType)

            tmpStr = "Create SelectTransactionTemp"
            ' Dropping first empties any table left by an earlier run with the same posComID.
            ' Otherwise Create Table If Not Exists would keep that table along with its old rows.
            cmdText = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)

            ' Holds the transactions whose events are collected. The (TransactionID, ComputerID)
            ' index added next serves the joins of every history section.
            cmdText = "Create Table If Not Exists SelectTransactionTemp" & posComID _
            & " (TransactionID int NOT NULL, ComputerID int NOT NULL," _
            & " ShopID int NOT NULL, OpenTime datetime ); "
            DBUtil.sqlExecute(cmdText, objCnn)

            cmdText = "ALTER TABLE SelectTransactionTemp" & posComID _
            & " ADD INDEX TransIndex (TransactionID, ComputerID);"
            DBUtil.sqlExecute(cmdText, objCnn)

            ' Transactions are taken from both OrderTransaction and OrderTransactionFront with the
            ' same shop and SaleDate filter, so a transaction present in both tables gets two rows
            ' here.
            cmdText = "Insert INTO SelectTransactionTemp" & posComID _
            & "(TransactionID, ComputerID, ShopID, OpenTime)" _
            & " Select TransactionID, ComputerID, ShopID, OpenTime" _
            & " From OrderTransaction" _
            & " Where ShopID IN (" & groupOfShopID & ") " & saleDateStr
            DBUtil.sqlExecute(cmdText, objCnn)

            cmdText = "Insert INTO SelectTransactionTemp" & posComID _
            & "(TransactionID, ComputerID, ShopID, OpenTime) " _
            & " Select TransactionID, ComputerID, ShopID, OpenTime" _
            & " From OrderTransactionFront" _
            & " Where ShopID IN (" & groupOfShopID & ") " & saleDateStr
            DBUtil.sqlExecute(cmdText, objCnn)

            tmpStr = "Create MoveTable Temp"
            cmdText = "Drop Table If Exists MoveTableTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)

            ' Created even when viewMoveTable is False, because the report inserts and the summary
            ' query read it whatever the flags are; in that case it simply stays empty.
            cmdText = "Create Table If Not Exists MoveTableTemp" & posComID _
                & " (HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY," _
                & " TransactionID int NOT NULL, ComputerID int NOT NULL," _
                & " ShopID int NOT NULL, TableID int NOT NULL," _
                & "  TableName varchar(100)," _
                & " ToTransactionID int NOT NULL, ToComputerID int NOT NULL, " _
                & " ToTableID int NOT NULL, ToTableName varchar(100)," _
                & " MoveStaffID int NOT NULL,  MoveStaffCode varchar(20) NULL," _
                & " MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " _
                & " MoveDateTime datetime, FrontFunctionID int NOT NULL," _
                & " HistoryNote varchar(255) NULL); "
            DBUtil.sqlExecute(cmdText, objCnn)

            cmdText = "ALTER TABLE MoveTableTemp" & posComID _
            & " ADD INDEX TransIndex (TransactionID, ComputerID);"
            DBUtil.sqlExecute(cmdText, objCnn)

            If viewMoveTable Then
                ' ReDim Preserve with the current Length adds one empty slot at the end, which the
                ' next line fills. The array starts with no elements.
                ReDim Preserve frontFunctionIdList(frontFunctionIdList.Length)
                If displayDetailForChangeCombineTable Then
                    ' With the detail flag on, this first pass takes only ids 33 and 34; ids 8, 9,
                    ' 11 and 12 are read by the second pass and by the move-order section instead.
                    ' With the flag off, all six ids are read here in one pass.
                    frontFunctionIdList(frontFunctionIdList.Length - 1) = "33,34"
                Else
                    frontFunctionIdList(frontFunctionIdList.Length - 1) = "8,9,11,12,33,34"
                End If
                tmpStr = "Insert Data To MoveTableTemp"
                ' A history row belongs to a selected transaction when that transaction is its
                ' source or its target. Only moves at or after the transaction's OpenTime count.
                computerNameCondition = "((ot.TransactionID = hmt.TransactionID " _
                    & "AND ot.ComputerID = hmt.ComputerID) OR " _
                    & "(ot.TransactionID = hmt.ToTransactionID" _
                    & " AND ot.ComputerID = hmt.ToComputerID)) AND hmt.MoveDateTime >= ot.OpenTime "
                ' Distinct collapses copies that appear when a move joins more than one selected
                ' row, for instance when both its ends are selected, provided the selected values
                ' match. Staff and source table are inner joins, so a move whose staff or source
                ' table is missing is dropped. The target table is a left join, so an unknown
                ' target keeps a NULL ToTableName.
                cmdText = "Insert INTO MoveTableTemp" & posComID _
                     & "(TransactionID, ComputerID, ShopID," _
                    & " TableID, TableName, ToTransactionID," _
                    & " ToComputerID, ToTableID," _
                    & "  ToTableName," _
                    & " MoveStaffID, MoveStaffCode," _
                    & " MoveStaffFirstName," _
                    & " MoveStaffLastName, MoveDateTime," _
                    & " FrontFunctionID, HistoryNote) " _
                    & " Select Distinct hmt.TransactionID, hmt.ComputerID, ot.ShopID," _
                    & " hmt.TableID, t1.TableName, hmt.ToTransactionID, " _
                    & " hmt.ToComputerID, hmt.ToTableID, t2.TableName," _
                    & " hmt.MoveStaffID, s.StaffCode, " _
                    & " s.StaffFirstName, s.StaffLastName, hmt.MoveDateTime," _
                    & " hmt.FrontFunctionID, hmt.HistoryNote" _
                    & " From SelectTransactionTemp" & posComID _
                    & " ot INNER JOIN HistoryOfMoveTable hmt ON " _
                    & computerNameCondition _
                    & " INNER JOIN Staffs s ON s.StaffID = hmt.MoveStaffID " _
                    & " INNER JOIN TableNo t1 ON t1.TableID = hmt.TableID " _
                    & "LEFT OUTER JOIN TableNo t2 ON t2.TableID = hmt.ToTableID" _
                    & " Where hmt.FrontFunctionID IN (" _
                    & frontFunctionIdList(frontFunctionIdList.Length - 1) & ")" _
                    & " Order By hmt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                If displayDetailForChangeCombineTable Then
                    tmpStr = "Insert Data To MoveTable Temp For Display Detail Change/ Combile Table"
                    ' The summary column list for this section now covers all six ids, although
                    ' they were read in two passes.
                    frontFunctionIdList(frontFunctionIdList.Length - 1) &= ",8,9,11,12"
                    frontFunctionIdStr = "8,9,11,12"
                    computerNameCondition = "((ot.TransactionID = hmt.TransactionID " _
                        & "AND ot.ComputerID = hmt.ComputerID) OR " _
                        & "(ot.TransactionID = hmt.ToTransactionID" _
                        & " AND ot.ComputerID = hmt.ToComputerID)) AND hmt.MoveDateTime >= ot.OpenTime "
                    ' Works like the first pass but reads only ids 8, 9, 11 and 12. It keeps only
                    ' moves that have no HistoryOfMoveOrderDetail row matching on both
                    ' transactions, both tables and the move time; hmo.ToTableID IS NULL marks the
                    ' missing match. Moves that do have item detail are left to the move-order
                    ' section, which reads these ids too in this mode.
                    cmdText = "Insert INTO MoveTableTemp" & posComID _
                         & "(TransactionID, ComputerID, ShopID," _
                        & " TableID, TableName, ToTransactionID," _
                        & " ToComputerID, ToTableID," _
                        & "  ToTableName," _
                        & " MoveStaffID, MoveStaffCode," _
                        & " MoveStaffFirstName," _
                        & " MoveStaffLastName, MoveDateTime," _
                        & " FrontFunctionID, HistoryNote) " _
                        & " Select Distinct hmt.TransactionID, hmt.ComputerID, ot.ShopID," _
                        & " hmt.TableID, t1.TableName, hmt.ToTransactionID, " _
                        & " hmt.ToComputerID, hmt.ToTableID, t2.TableName," _
                        & " hmt.MoveStaffID, s.StaffCode, " _
                        & " s.StaffFirstName, s.StaffLastName, hmt.MoveDateTime," _
                        & " hmt.FrontFunctionID, hmt.HistoryNote" _
                        & " From SelectTransactionTemp" & posComID _
                        & " ot INNER JOIN HistoryOfMoveTable hmt ON " _
                        & computerNameCondition _
                        & " INNER JOIN Staffs s ON s.StaffID = hmt.MoveStaffID " _
                        & " INNER JOIN TableNo t1 ON t1.TableID = hmt.TableID " _
                        & "LEFT OUTER JOIN TableNo t2 ON t2.TableID = hmt.ToTableID " _
                        & " LEFT OUTER JOIN HistoryOfMoveOrderDetail hmo ON hmt.TransactionID = hmo.TransactionID AND hmt.ComputerID = hmo.ComputerID AND " _
                        & " hmt.ToTransactionID = hmo.ToTransactionID AND hmt.ToComputerID = hmo.ToComputerID AND hmt.TableID = hmo.TableID AND " _
                        & " hmt.ToTableID = hmo.ToTableID AND hmt.MoveDateTime = hmo.MoveDateTime Where hmt.FrontFunctionID IN (" _
                        & frontFunctionIdStr & ") AND hmo.ToTableID IS NULL" _
                        & " Order By hmt.HistoryID "
                    DBUtil.sqlExecute(cmdText, objCnn)
                End If
            End If

            tmpStr = "Create MoveOrder Temp"
            cmdText = "Drop Table If Exists MoveOrderTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)

            ' Always created, since the report inserts and the summary query read it whatever the
            ' flags are. It is filled only when viewMoveOrder is set.
            cmdText = "Create Table If Not Exists MoveOrderTemp" & posComID _
                & " (HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY," _
                & " TransactionID int NOT NULL, ComputerID int NOT NULL, " _
                & " ShopID int NOT NULL, TableID int NOT NULL, ProductID int NOT NULL, " _
                & " ProductName varchar(100), OrderAmount decimal(18,4)," _
                & " ToTransactionID int NOT NULL, " _
                & " ToComputerID int NOT NULL, ToTableID int NOT NULL," _
                & " ToTransactionOriginalAmount decimal(18,4), MoveAmount decimal(18,4), " _
                & " ProductPrice decimal(18,4), MoveStaffID int NOT NULL, " _
                & " MoveStaffCode varchar(20) NULL," _
                & " MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " _
                & " OrderDateTime datetime, MoveDateTime datetime," _
                & " MoveComputerID int, FrontFunctionID int NOT NULL," _
                & " HistoryNote text NULL); "
            DBUtil.sqlExecute(cmdText, objCnn)

            If viewMoveOrder Then

                tmpStr = "Create MoveOrderDetail Temp"
                cmdText = "Drop Table If Exists MoveOrderDetailTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Item-level staging table: one row per moved order detail line, before lines of
                ' the same product and event are merged into MoveOrderTemp.
                cmdText = "Create Table If Not Exists MoveOrderDetailTemp" & posComID _
                    & " (HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY," _
                    & " TransactionID int NOT NULL, ComputerID int NOT NULL, " _
                    & " OrderDetailID int NOT NULL, ShopID int NOT NULL, TableID int NOT NULL, ProductID int NOT NULL, " _
                    & " ProductName varchar(100), OrderAmount decimal(18,4)," _
                    & " ToTransactionID int NOT NULL, " _
                    & " ToComputerID int NOT NULL, ToTableID int NOT NULL," _
                    & " ToTransactionOriginalAmount decimal(18,4), MoveAmount decimal(18,4), " _
                    & " ProductPrice decimal(18,4), MoveStaffID int NOT NULL, " _
                    & " MoveStaffCode varchar(20) NULL," _
                    & " MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " _
                    & " OrderDateTime datetime, MoveDateTime datetime," _
                    & " MoveComputerID int, FrontFunctionID int NOT NULL," _
                    & " HistoryNote varchar(255) NULL); "
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Applies the same source-or-target rule as for table moves, this time to the
                ' order-detail history.
                computerNameCondition = "((ot.TransactionID = hmo.TransactionID " _
                    & "AND ot.ComputerID = hmo.ComputerID) OR " _
                    & "(ot.TransactionID = hmo.ToTransactionID" _
                    & " AND ot.ComputerID = hmo.ToComputerID)) AND hmo.MoveDateTime >= ot.OpenTime "

                ' When the history table lacks ProductPrice, the rows get -99 and a NULL
                ' OrderDateTime; -99 is the same price that table-move rows carry in the report.
                ' When ToTransactionOriginalAmount is missing, it reads as 0.
                If CheckTableColumn("HistoryOfMoveOrderDetail", "ProductPrice", objCnn) = True Then
                    orderConditionStr &= ", hmo.ProductPrice, hmo.OrderDateTime "
                Else
                    orderConditionStr &= ", -99 as ProductPrice, NULL as OrderDateTime "
                End If

                If CheckTableColumn("HistoryOfMoveOrderDetail", "ToTransactionOriginalAmount", objCnn) = True Then
                    orderConditionStr &= ", hmo.ToTransactionOriginalAmount "
                Else
                    orderConditionStr &= ", 0 as ToTransactionOriginalAmount  "
                End If

                ReDim Preserve frontFunctionIdList(frontFunctionIdList.Length)
                ' Ids 10, 13 and 31 are always read here. With the detail flag on, the table-move
                ' ids 8, 9, 11 and 12 are added, so their HistoryOfMoveOrderDetail rows become
                ' item rows.
                frontFunctionIdList(frontFunctionIdList.Length - 1) = "10,13,31"
                If displayDetailForChangeCombineTable Then
                    frontFunctionIdList(frontFunctionIdList.Length - 1) &= ", 8,9,11,12"
                End If

                'Insert Data From HistoryOfMoveOrderDetail with OtherProduct <> 1 
                tmpStr = "Insert MoveOrderDetail : Normal Product"
                ' Rows with a ProductID take their name from Products. The comma joins act as
                ' inner joins, so a line whose staff or product is missing is dropped. Lines with
                ' ProductID 0 are handled by the next insert.
                cmdText = "Insert INTO MoveOrderDetailTemp" & posComID _
                    & "(TransactionID, ComputerID, OrderDetailID, ShopID, TableID, ProductID, ProductName, OrderAmount, " _
                    & " ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveStaffCode, " _
                    & "MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, MoveComputerID, FrontFunctionID, HistoryNote, ProductPrice, OrderDateTime, ToTransactionOriginalAmount) " _
                    & " Select Distinct hmo.TransactionID, hmo.ComputerID, hmo.OrderDetailID, ot.ShopID, hmo.TableID, hmo.ProductID, p.ProductName, " _
                    & " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " _
                    & " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, hmo.MoveComputerID, " _
                    & " hmo.FrontFunctionID, hmo.HistoryNote " _
                    & orderConditionStr _
                    & "From SelectTransactionTemp" & posComID _
                    & " ot, HistoryOfMoveOrderDetail hmo, " _
                    & " Staffs s, Products p Where " _
                    & computerNameCondition _
                    & " AND  s.StaffID = hmo.MoveStaffID AND p.ProductID = hmo.ProductID AND hmo.ProductID <> 0 AND " _
                    & " hmo.FrontFunctionID IN (" _
                    & frontFunctionIdList(frontFunctionIdList.Length - 1) & ") Order By hmo.MoveDateTime, hmo.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                'Insert Data From HistoryOfMoveOrderDetail with OtherProduct = 1 
                tmpStr = "Insert MoveOrderDetail : Other Product"
                ' Lines with ProductID 0 have no Products row, so the name comes from
                ' hmo.OtherProductName instead.
                cmdText = "Insert INTO MoveOrderDetailTemp" & posComID _
                    & "(TransactionID, ComputerID, OrderDetailID, ShopID, TableID, ProductID, ProductName, OrderAmount, " _
                    & " ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveStaffCode, " _
                    & "MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, MoveComputerID, FrontFunctionID, HistoryNote, ProductPrice, OrderDateTime, ToTransactionOriginalAmount) " _
                    & " Select Distinct hmo.TransactionID, hmo.ComputerID, hmo.OrderDetailID, ot.ShopID, hmo.TableID, hmo.ProductID, hmo.OtherProductName, " _
                    & " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " _
                    & " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, " _
                    & " hmo.MoveComputerID, hmo.FrontFunctionID, hmo.HistoryNote " _
                    & orderConditionStr _
                    & "From SelectTransactionTemp" & posComID _
                    & " ot, HistoryOfMoveOrderDetail hmo," _
                    & " Staffs s Where " _
                    & computerNameCondition _
                    & " AND  s.StaffID = hmo.MoveStaffID AND hmo.ProductID = 0 AND " _
                    & " hmo.FrontFunctionID IN (" _
                    & frontFunctionIdList(frontFunctionIdList.Length - 1) & ") Order By hmo.MoveDateTime, hmo.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert MoveOrder : Group Same Product"
                ' Merges the detail lines of one product moved in one event into one row; an event
                ' here means the same transactions, tables, staff, time, price and note.
                ' OrderAmount and MoveAmount are summed and the earliest OrderDateTime is kept.
                ' OrderDetailID is not grouped, so two lines of one product moved as 1 and 2 at
                ' once become one row with MoveAmount 3.
                cmdText = "Insert INTO MoveOrderTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID, TableID, ProductID, ProductName, OrderAmount, " _
                    & " ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveStaffCode, " _
                    & "MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, MoveComputerID, FrontFunctionID, HistoryNote, ProductPrice, OrderDateTime, " _
                    & "ToTransactionOriginalAmount" _
                    & ") Select TransactionID, ComputerID, ShopID, TableID, ProductID, ProductName, Sum(OrderAmount) as OrderAmount, " _
                    & " ToTransactionID, ToComputerID, ToTableID, Sum(MoveAmount) as MoveAmount, MoveStaffID, MoveStaffCode, " _
                    & "MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, MoveComputerID, FrontFunctionID, HistoryNote, ProductPrice, Min(OrderDateTime), ToTransactionOriginalAmount From MoveOrderDetailTemp" & posComID _
                    & " Group By TransactionID, ComputerID, ShopID, TableID, ProductID, ProductName, " _
                    & " ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveStaffCode, " _
                    & "MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, MoveComputerID, FrontFunctionID, HistoryNote, ProductPrice, ToTransactionOriginalAmount" _
                    & " Order By HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)
            End If

            tmpStr = "Create DeleteOrder Temp"
            cmdText = "Drop Table If Exists DeleteOrderTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)

            ' Always created, as the report inserts and the summary query read it. It is filled
            ' only when viewDeleteOrder is set.
            cmdText = "Create Table If Not Exists DeleteOrderTemp" & posComID _
                & " (HistoryID int NOT NULL AUTO_INCREMENT PRIMARY KEY," _
                & " TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL, " _
                & " TableID int NOT NULL, ProductID int NOT NULL, " _
                & " ProductName varchar(100), OrderAmount decimal(18,4) NOT NULL," _
                & " DeleteAmount decimal(18,4) NOT NULL," _
                & " ProductPrice decimal(18,4)," _
                & " DeleteStaffID int NOT NULL, " _
                & " DeleteStaffCode varchar(20) NULL," _
                & " DeleteStaffFirstName varchar(50), " _
                & "DeleteStaffLastName varchar(50), " _
                & " DeleteDateTime datetime, OrderDateTime datetime," _
                & " DeleteComputerID int, FrontFunctionID int NOT NULL," _
                & " HistoryNote varchar(255) NULL); "
            DBUtil.sqlExecute(cmdText, objCnn)

            If viewDeleteOrder Then
                tmpStr = "Insert To DeleteOrderTemp"

                ReDim Preserve frontFunctionIdList(frontFunctionIdList.Length)
                frontFunctionIdList(frontFunctionIdList.Length - 1) = "1,2,6,7,27,28"

                ' Without an OrderDateTime column the deletions get a NULL order time. This
                ' replaces the move-order extra columns rather than adding to them.
                If CheckTableColumn("HistoryOfChangeDetailSubmitOrder", "OrderDateTime", objCnn) = True Then
                    orderConditionStr = ", Min(hcs.OrderDateTime) as OrderDateTime "
                Else
                    orderConditionStr = ", NULL as OrderDateTime "
                End If

                ' Only the source side is matched here, and a change must be at or after the
                ' transaction's OpenTime. ChangeAmount is summed per transaction, table, product,
                ' price, staff, change time, computer, function and note. For example, two changes
                ' of 1 on the same product at the same ChangeDateTime become one deletion of 2.
                cmdText = "Insert INTO DeleteOrderTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID, TableID, ProductID, ProductName, OrderAmount, DeleteAmount, ProductPrice, " _
                    & " DeleteStaffID, DeleteStaffCode, DeleteStaffFirstName, DeleteStaffLastName, DeleteDateTime, DeleteComputerID, " _
                    & " FrontFunctionID, HistoryNote, OrderDateTime) " _
                    & " Select hcs.TransactionID, hcs.ComputerID, ot.ShopID, hcs.TableID, hcs.ProductID, hcs.ProductName, " _
                    & " hcs.OrderAmount, Sum(hcs.ChangeAmount) as ChangeAmount, hcs.ProductPrice," _
                    & " hcs.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hcs.ChangeDateTime, " _
                    & " hcs.ChangeComputerID, hcs.FrontFunctionID, hcs.HistoryNote " _
                    & orderConditionStr _
                  & "From SelectTransactionTemp" & posComID _
                    & " ot, HistoryOfChangeDetailSubmitOrder hcs," _
                    & " Staffs s Where " _
                    & "ot.TransactionID = hcs.TransactionID AND ot.ComputerID = hcs.ComputerID " _
                    & "AND hcs.ChangeDateTime >= ot.OpenTime" _
                    & " AND  s.StaffID = hcs.StaffID AND hcs.FrontFunctionID IN (" _
                    & frontFunctionIdList(frontFunctionIdList.Length - 1) _
                    & ") Group By" _
                    & " hcs.TransactionID, hcs.ComputerID, ot.ShopID, hcs.TableID, hcs.ProductID, hcs.ProductName,  hcs.OrderAmount, hcs.ProductPrice, " _
                    & "hcs.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hcs.ChangeDateTime, " _
                    & " hcs.ChangeComputerID, hcs.FrontFunctionID, hcs.HistoryNote Order By hcs.ChangeDateTime, hcs.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)
            End If

            ' The detail branch rebuilds SelectTransactionTemp from the collected events. This way
            ' receipt data is fetched for both ends of each move, including target transactions
            ' that the shop or date filter did not select.
            If isForSummaryData = False Then
                tmpStr = "Insert Transaction To SelectTransactionTemp From Move Data Table"
                cmdText = "Delete From SelectTransactionTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Each enabled section adds the source transactions of its events; the move
                ' sections also add the target transactions. OpenTime stays NULL from here on.
                If viewMoveTable Then
                    cmdText = "Insert INTO SelectTransactionTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID) " _
                        & "Select TransactionID, ComputerID, ShopID From MoveTableTemp" _
                        & posComID
                    DBUtil.sqlExecute(cmdText, objCnn)

                    ' Target transactions are stored under the ShopID of the selected row the
                    ' event was joined through.
                    cmdText = "Insert INTO SelectTransactionTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID) " _
                        & "Select ToTransactionID, ToComputerID, ShopID From MoveTableTemp" _
                        & posComID
                    DBUtil.sqlExecute(cmdText, objCnn)
                End If

                If viewMoveOrder Then
                    cmdText = "Insert INTO SelectTransactionTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID) " _
                        & "Select TransactionID, ComputerID, ShopID From MoveOrderTemp" _
                        & posComID
                    DBUtil.sqlExecute(cmdText, objCnn)

                    cmdText = "Insert INTO SelectTransactionTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID) " _
                        & "Select ToTransactionID, ToComputerID, ShopID From MoveOrderTemp" _
                        & posComID
                    DBUtil.sqlExecute(cmdText, objCnn)
                End If

                ' Deletions have no target, so only their source transactions are added.
                If viewDeleteOrder Then
                    cmdText = "Insert INTO SelectTransactionTemp" & posComID _
                    & "(TransactionID, ComputerID, ShopID) " _
                        & "Select TransactionID, ComputerID, ShopID From DeleteOrderTemp" _
                        & posComID
                    DBUtil.sqlExecute(cmdText, objCnn)
                End If

                tmpStr = "Create MoveTransTemp/ MoveTransactionPayDetailTemp"
                cmdText = "Drop Table If Exists MoveTransTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                cmdText = "Create Table If Not Exists MoveTransTemp" & posComID _
                        & " (TransactionID int NOT NULL," _
                        & " ComputerID int NOT NULL); "
                DBUtil.sqlExecute(cmdText, objCnn)

                ' In the refilled list a transaction appears once for each event end. Distinct
                ' reduces this to one row per transaction and computer.
                cmdText = "Insert INTO MoveTransTemp" & posComID _
                    & " Select Distinct TransactionID, ComputerID" _
                    & " From SelectTransactionTemp" & posComID
                DBUtil.sqlExecute(cmdText, objCnn)

                cmdText = "Drop Table If Exists MoveTransactionPayDetailTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Holds one pay-type string per transaction. Its index serves the left join when
                ' the receipt rows are built.
                cmdText = "Create Table If Not Exists MoveTransactionPayDetailTemp" & posComID _
                        & " (TransactionID int NOT NULL," _
                        & " ComputerID int NOT NULL," _
                        & " PayTypeName varchar(255) NULL); "
                DBUtil.sqlExecute(cmdText, objCnn)

                cmdText = "ALTER TABLE MoveTransactionPayDetailTemp" & posComID _
                    & " ADD INDEX MoveTransDetailIndex (TransactionID, ComputerID);"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Payment names are gathered only when the first display flag is True. An empty
                ' array or a False flag leaves the table empty, so PayTypeName comes out NULL for
                ' rows with a receipt number.
                If displayDataType.Length > 0 Then
                    If displayDataType(0) = True Then
                        tmpStr = "Insert To MoveTransactionPayDetailTemp"
                        ' Group_Concat joins the display names of all payments of one transaction
                        ' into one comma-separated string; two payments, for example, give
                        ' "name1,name2". A transaction without PayDetail rows gets no row.
                        cmdText = "INSERT INTO MoveTransactionPayDetailTemp" & posComID _
                            & "(TransactionID, ComputerID, PayTypeName)" _
                            & " Select ot.TransactionID, ot.ComputerID," _
                            & " Group_Concat(pt.DisplayName) as PayTypeName" _
                            & " From MoveTransTemp" & posComID & " ot, PayDetail pd," _
                            & " PayType pt Where ot.TransactionID = pd.TransactionID" _
                            & " AND ot.ComputerID = pd.ComputerID" _
                            & " AND pd.PayTypeID = pt.TypeID" _
                            & " Group By ot.TransactionID, ot.ComputerID "
                        DBUtil.sqlExecute(cmdText, objCnn)
                    End If
                End If

                tmpStr = "Create Table MoveTransactionDetailTemp"
                cmdText = "Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' One row per transaction, or more if several DocumentType rows match, holding the
                ' receipt number, header, status, dates and payment names. The report reads these
                ' for both the source and the target side.
                cmdText = "Create Table If Not Exists MoveTransactionDetailTemp" & posComID _
                        & " (TransactionID int NOT NULL," _
                        & " ComputerID int NOT NULL, DocType int NOT NULL, " _
                        & " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL," _
                        & " ReceiptID int NOT NULL, " _
                        & " DocumentTypeHeader varchar(20) NULL," _
                        & " TransactionStatusID int NOT NULL, SaleDate Date NULL, " _
                        & " ShopID int NOT NULL, PaidTime datetime NULL, CloseTime datetime NULL," _
                        & " PayTypeName varchar(255) NULL); "
                DBUtil.sqlExecute(cmdText, objCnn)

                cmdText = "ALTER TABLE MoveTransactionDetailTemp" & posComID _
                & " ADD INDEX MoveTransDetailIndex (TransactionID, ComputerID);"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' Chooses which DocumentType rows supply the receipt header for ordinary statuses.
                ' A value of 0 uses the rows with ComputerID 0, and 1 uses those of the computer
                ' that closed the transaction. Any other value accepts the rows of every computer.
                If fSystemType = 0 Then
                    computerNameCondition = " AND dt.ComputerID = 0 "
                ElseIf fSystemType = 1 Then
                    computerNameCondition = " AND dt.ComputerID = ot.CloseComputerID "
                Else
                    computerNameCondition = ""
                End If

                ' Reused here for TransactionStatusID values, not front function ids. Transactions
                ' with status 11, 12 or 13 take the header from their own shop's DocumentType row
                ' with ComputerID 0. All others take it from the ShopID 0 row chosen by the
                ' computer condition above.
                frontFunctionIdStr = "11, 12, 13"
                tmpStr = "Insert To MoveTransactionDetailTemp : Normal/ Stock Only Transaction"
                ' Reads only transactions in OrderTransaction that have a receipt number. The
                ' inner join with DocumentType in language 1 drops a transaction with no matching
                ' type row, and a transaction matching several rows gets one row for each.
                cmdText = "Insert INTO MoveTransactionDetailTemp" & posComID _
                        & "(TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, " _
                        & "TransactionStatusId, SaleDate, ShopID, PaidTime, CloseTime, PayTypeName)" _
                        & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " _
                        & " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID, ot.PaidTime, ot.CloseTime, pd.PayTypeName" _
                        & " From MoveTransTemp" & posComID & " mt INNER JOIN OrderTransaction ot" _
                        & " ON mt.TransactionID = ot.TransactionID" _
                        & " AND mt.ComputerID = ot.ComputerID" _
                        & " INNER JOIN DocumentType dt ON ot.DocType = dt.DocumentTypeID" _
                         & " AND dt.LangID = 1 AND " _
                        & " ((ot.TransactionStatusID NOT IN (" & frontFunctionIdStr & ") AND dt.ShopID = 0 " & computerNameCondition & ")" _
                        & " OR  (ot.TransactionStatusID IN (" & frontFunctionIdStr & ") AND dt.ShopID = ot.ShopID AND dt.ComputerID = 0)) " _
                        & " LEFT OUTER JOIN MoveTransactionPayDetailTemp" & posComID & " pd ON ot.TransactionID = pd.TransactionID" _
                        & " AND ot.ComputerID = pd.ComputerID" _
                        & " Where ot.ReceiptID <> 0 "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To MoveTransactionDetailTemp : ReceiptID = 0"
                ' Transactions without a receipt number get an empty header and an empty pay-type
                ' name, with no DocumentType lookup.
                cmdText = "Insert INTO MoveTransactionDetailTemp" & posComID _
                        & "(TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, " _
                        & "TransactionStatusId, SaleDate, ShopID, PaidTime, CloseTime, PayTypeName)" _
                        & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " _
                        & " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID, ot.PaidTime, ot.CloseTime, '' as PayTypeName" _
                        & " From MoveTransTemp" & posComID & " mt, OrderTransaction ot" _
                        & " Where mt.TransactionID = ot.TransactionID" _
                        & " AND mt.ComputerID = ot.ComputerID" _
                        & " AND  ot.ReceiptID = 0 "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To MoveTransactionDetailTemp : No Transaction"
                ' Pairs not found in OrderTransaction at all, such as those only in
                ' OrderTransactionFront, get a placeholder row. It has zero receipt fields, status
                ' -1, no dates and ShopID 0, so the event joins below still find them.
                cmdText = "Insert INTO MoveTransactionDetailTemp" & posComID _
                        & "(TransactionID, ComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, DocumentTypeHeader, " _
                        & "TransactionStatusId, SaleDate, ShopID, PaidTime, CloseTime, PayTypeName)" _
                        & " Select mt.TransactionID, mt.ComputerID, 0,0,0,0, '', -1, NULL, 0, NULL, NULL, NULL" _
                        & " From MoveTransTemp" & posComID & " mt LEFT OUTER JOIN OrderTransaction ot ON " _
                        & " mt.TransactionID = ot.TransactionID" _
                        & " AND mt.ComputerID = ot.ComputerID" _
                        & " Where ot.TransactionID Is NULL "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Create Table GenerateHistoryReportTemp"
                cmdText = "Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";"
                DBUtil.sqlExecute(cmdText, objCnn)

                ' One layout serves every event kind, with the From and To fields holding both
                ' transactions' receipt data. HistoryOrder numbers the rows in insertion order,
                ' and the final query uses it to keep that order among events with the same
                ' MoveDateTime.
                cmdText = "Create Table If Not Exists GenerateHistoryReportTemp" & posComID _
                        & " (HistoryOrder int AUTO_INCREMENT PRIMARY KEY, TransactionID int NOT NULL," _
                        & " ComputerID int NOT NULL, TableName varchar(100) NULL, " _
                        & " ToTransactionID int NOT NULL, ToComputerID int NOT NULL," _
                        & " ToTableName varchar(255) NULL, " _
                        & " MoveStaffCode varchar(50) NULL, MoveStaffFirstName varchar(100) NULL, " _
                        & " MoveStaffLastName varchar(100), MoveDateTime datetime NULL, FrontFunctionID int NOT NULL, " _
                        & " ProductName varchar(100), OrderAmount decimal(18,4), MoveAmount decimal(18,4), " _
                        & " ToTransactionOriginalAmount decimal(18,4), ProductPrice decimal(18,4), OrderDateTime datetime, " _
                        & " FromDocType int NOT NULL, FromReceiptYear int NOT NULL, FromReceiptMonth tinyint NOT NULL, " _
                        & " FromReceiptID int NOT NULL, FromDocumentTypeHeader varchar(20), FromTransactionStatusID tinyint," _
                        & " FromSaleDate date NULL, " _
                        & " ToDocType int NOT NULL, ToReceiptYear int NOT NULL, ToReceiptMonth tinyint NOT NULL, " _
                        & " ToReceiptID int NOT NULL, " _
                        & " ToDocumentTypeHeader varchar(20), ToTransactionStatusID tinyint," _
                        & " ToSaleDate date NULL, " _
                        & " FrontFunctionCode varchar(10) NULL," _
                        & " HistoryNote varchar(255) NULL, FromPaidTime datetime NULL, FromCloseTime datetime NULL, " _
                        & " ToPaidTime datetime NULL, ToCloseTime datetime NULL, FromPayTypeName varchar(255), ToPayTypeName varchar(255)); "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To GenerateHistoryReportTemp : MoveOrder"
                ' Covers item moves between two real tables. Both table names come from TableNo,
                ' and the source and target receipt rows come from MoveTransactionDetailTemp. Rows
                ' without a FrontFunctionDescription entry are dropped. The grouping merges rows
                ' that agree on every listed column, and ToTableName joins the target names of the
                ' merged rows with commas.
                cmdText = "Insert INTO GenerateHistoryReportTemp" & posComID _
                    & "(TransactionID, ComputerID, TableName, " _
                    & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, " _
                    & " ToTransactionOriginalAmount, ProductPrice, OrderDateTime, FromDocType, " _
                    & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                    & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                    & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                    & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode," _
                    & " HistoryNote,  FromPaidTime, FromCloseTime, ToPaidTime, ToCloseTime, FromPayTypeName, ToPayTypeName) Select " _
                    & " mt.TransactionID, mt.ComputerID, t1.TableName, mt.ToTransactionID, mt.ToComputerID, " _
                    & " Group_Concat(t2.TableName) as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " _
                    & " mt.MoveDateTime, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount, " _
                    & " mt.ToTransactionOriginalAmount, mt.ProductPrice, mt.OrderDateTime, " _
                    & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                    & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                    & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                    & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                    & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                    & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                    & " mt.HistoryNote, ot1.PaidTime, ot1.CloseTime, ot2.PaidTime, ot2.CloseTime, ot1.PayTypeName, ot2.PayTypeName From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                    & " TableNo t1, TableNo t2, MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                    & " t1.TableID = mt.TableID AND t2.TableID = mt.ToTableID AND mt.TableID <> 0 AND mt.ToTableID <> 0 AND " _
                    & " mt.ToTransactionID = ot2.TransactionID AND mt.ToComputerID = ot2.ComputerID AND " _
                    & " ff.FrontFunctionID = mt.FrontFunctionID Group By " _
                    & " mt.TransactionID, mt.ComputerID, t1.TableName, mt.ToTransactionID, mt.ToComputerID, " _
                    & " mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, mt.MoveDateTime, mt.FrontFunctionID, " _
                    & " mt.ProductName, mt.OrderAmount, mt.MoveAmount, " _
                    & " mt.ToTransactionOriginalAmount, mt.ProductPrice, mt.OrderDateTime, " _
                    & " ot1.DocType, ot1.ReceiptYear, ot1.ReceiptMonth, ot1.ReceiptID, ot1.DocumentTypeHeader, " _
                    & " ot1.TransactionStatusID, ot1.SaleDate, ot2.DocType, ot2.ReceiptYear, ot2.ReceiptMonth, " _
                    & " ot2.ReceiptID, ot2.DocumentTypeHeader, ot2.TransactionStatusID, ot2.SaleDate, ff.FrontFunctionCode, mt.HistoryNote, " _
                    & " ot1.PaidTime, ot1.CloseTime, ot2.PaidTime, ot2.CloseTime, ot1.PayTypeName, ot2.PayTypeName Order By mt.MoveDateTime, mt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To GenerateHistoryReportTemp : MoveOrder 2"
                ' Covers item moves where either table id is 0. No TableNo lookup is possible
                ' there, so both names are blank and no grouping is done.
                cmdText = "Insert INTO GenerateHistoryReportTemp" & posComID _
                    & "(TransactionID, ComputerID, TableName, " _
                    & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, " _
                    & " ToTransactionOriginalAmount, ProductPrice, OrderDateTime, FromDocType, " _
                    & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                    & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                    & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                    & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode," _
                    & " HistoryNote,  FromPaidTime, FromCloseTime, ToPaidTime, ToCloseTime, FromPayTypeName, ToPayTypeName) Select " _
                    & " mt.TransactionID, mt.ComputerID, '', mt.ToTransactionID, mt.ToComputerID," _
                    & " '' as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " _
                    & " mt.MoveDateTime, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount, " _
                    & " mt.ToTransactionOriginalAmount, mt.ProductPrice, mt.OrderDateTime, " _
                    & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                    & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                    & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                    & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                    & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                    & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                    & " mt.HistoryNote, ot1.PaidTime, ot1.CloseTime, ot2.PaidTime, ot2.CloseTime, ot1.PayTypeName, ot2.PayTypeName From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                    & " MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                    & " (mt.TableID = 0 OR mt.ToTableID = 0) AND mt.ToTransactionID = ot2.TransactionID AND " _
                    & " mt.ToComputerID = ot2.ComputerID AND ff.FrontFunctionID = mt.FrontFunctionID Order By mt.MoveDateTime, mt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To GenerateHistoryReportTemp : MoveTable"
                ' Table moves carry no item, so ProductName is blank, the amounts are 0 and
                ' ProductPrice is -99. Rows that agree on every grouped column but name different
                ' target tables become one row listing both names, for example "T2,T3". That
                ' happens when one move goes into two tables of the same target transaction.
                cmdText = "Insert INTO GenerateHistoryReportTemp" & posComID _
                    & "(TransactionID, ComputerID, TableName, " _
                    & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, " _
                    & " ToTransactionOriginalAmount, ProductPrice, OrderDateTime, FromDocType, " _
                    & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                    & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                    & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                    & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode," _
                    & " HistoryNote,  FromPaidTime, FromCloseTime, ToPaidTime, ToCloseTime, FromPayTypeName, ToPayTypeName) Select mt.TransactionID, mt.ComputerID, mt.TableName, mt.ToTransactionID, mt.ToComputerID, Group_Concat(mt.ToTableName) as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, mt.MoveDateTime, " _
                    & " mt.FrontFunctionID, '' as ProductName, 0 as OrderAmount, 0 as MoveAmount,  " _
                    & " 0 as ToTransactionOriginalAmount, -99 as ProductPrice, NULL as OrderDateTime, " _
                    & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                    & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                    & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                    & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                    & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                    & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                    & " mt.HistoryNote, ot1.PaidTime, ot1.CloseTime, ot2.PaidTime, ot2.CloseTime, ot1.PayTypeName, ot2.PayTypeName From MoveTableTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                    & " MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                    & " mt.ToTransactionID = ot2.TransactionID AND mt.ToComputerID = ot2.ComputerID AND " _
                    & " ff.FrontFunctionID = mt.FrontFunctionID Group By" _
                    & " mt.TransactionID, mt.ComputerID, mt.TableName, mt.ToTransactionID, mt.ToComputerID, " _
                    & " mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, mt.MoveDateTime, " _
                    & " mt.FrontFunctionID, ot1.DocType, ot1.ReceiptYear, ot1.ReceiptMonth, " _
                    & " ot1.ReceiptID, ot1.DocumentTypeHeader, ot1.TransactionStatusID, ot1.SaleDate, " _
                    & " ot2.DocType, ot2.ReceiptYear, ot2.ReceiptMonth, ot2.ReceiptID, ot2.DocumentTypeHeader, " _
                    & " ot2.TransactionStatusID, ot2.SaleDate, ff.FrontFunctionCode, mt.HistoryNote, " _
                    & " ot1.PaidTime, ot1.CloseTime, ot2.PaidTime, ot2.CloseTime, ot1.PayTypeName, ot2.PayTypeName Order By mt.MoveDateTime, mt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To GenerateHistoryReportTemp : DeleteOrder"
                ' Deletions fill the target side with zeros and blanks. They put DeleteAmount in
                ' MoveAmount and the ordered amount in ToTransactionOriginalAmount. This insert
                ' covers deletions at a table, whose name comes from TableNo.
                cmdText = "Insert INTO GenerateHistoryReportTemp" & posComID _
                    & "(TransactionID, ComputerID, TableName, " _
                    & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, " _
                    & " ToTransactionOriginalAmount, ProductPrice, OrderDateTime, FromDocType, " _
                    & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                    & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                    & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                    & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode," _
                    & " HistoryNote,  FromPaidTime, FromCloseTime, ToPaidTime, ToCloseTime, FromPayTypeName, ToPayTypeName) Select dt.TransactionID, dt.ComputerID, t.TableName, 0 as ToTransactionID, 0 as ToComputerID, " _
                    & " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " _
                    & " dt.DeleteDateTime, dt.FrontFunctionID, dt.ProductName, OrderAmount, DeleteAmount as MoveAmount,  " _
                    & " OrderAmount as ToTransactionOriginalAmount, dt.ProductPrice, dt.OrderDateTime, " _
                    & " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " _
                    & " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " _
                    & " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " _
                    & " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, '' as ToDocumentTypeHeader, " _
                    & " 0 as ToTransactionStatusID, NULL as ToSaleDate, ff.FrontFunctionCode, dt.HistoryNote, " _
                    & " ot.PaidTime, ot.CloseTime, NULL as ToPaidTime, NULL as ToCloseTime, ot.PayTypeName, '' as ToPayTypeName From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot, " _
                    & " TableNo t, FrontFunctionDescription ff Where dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " _
                    & " dt.TableID = t.TableID AND dt.TableID <> 0 AND" _
                    & " ff.FrontFunctionID = dt.FrontFunctionID" _
                    & " Order By dt.DeleteDateTime, dt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                tmpStr = "Insert To GenerateHistoryReportTemp : DeleteOrder 2"
                ' Deletions with TableID 0 get a blank table name, as no TableNo row applies.
                cmdText = "Insert INTO GenerateHistoryReportTemp" & posComID _
                    & "(TransactionID, ComputerID, TableName, " _
                    & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                    & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, " _
                    & " ToTransactionOriginalAmount, ProductPrice, OrderDateTime, FromDocType, " _
                    & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                    & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                    & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                    & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode," _
                    & " HistoryNote,  FromPaidTime, FromCloseTime, ToPaidTime, ToCloseTime, FromPayTypeName, ToPayTypeName) Select dt.TransactionID, dt.ComputerID, '' as TableName, 0 as ToTransactionID, 0 as ToComputerID, " _
                    & " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " _
                    & " dt.DeleteDateTime, dt.FrontFunctionID, dt.ProductName, OrderAmount, DeleteAmount as MoveAmount,  " _
                    & " OrderAmount as ToTransactionOriginalAmount, dt.ProductPrice, dt.OrderDateTime, " _
                    & " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " _
                    & " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " _
                    & " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " _
                    & " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, '' as ToDocumentTypeHeader, " _
                    & " 0 as ToTransactionStatusID, NULL as ToSaleDate, ff.FrontFunctionCode, dt.HistoryNote, " _
                    & " ot.PaidTime, ot.CloseTime, NULL as ToPaidTime, NULL as ToCloseTime, ot.PayTypeName, '' as ToPayTypeName From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot, " _
                    & " FrontFunctionDescription ff Where dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " _
                    & " dt.TableID = 0 AND" _
                    & " ff.FrontFunctionID = dt.FrontFunctionID" _
                    & " Order By dt.DeleteDateTime, dt.HistoryID "
                DBUtil.sqlExecute(cmdText, objCnn)

                ' LangID 2 reads Description_TH and any other value reads Description. Both
                ' branches overwrite the initial value and supply the leading comma the select
                ' needs.
                Dim tmpDescription As String = "b.Description"
                If LangID = 2 Then
                    tmpDescription = ",b.Description_TH As Description"
                Else
                    tmpDescription = ",b.Description As Description"
                End If

                ' The left join is filtered on DisplayInReport 1 or 2. Rows whose function has no
                ' description row, or has another DisplayInReport value, are left out.
                cmdText = "Select a.*" & tmpDescription & " From GenerateHistoryReportTemp" & posComID _
                            & " a left outer join FrontFunctionDescription b ON a.FrontFunctionID=b.FrontFunctionID where DisplayInReport IN (1,2) " _
                            & " Order by MoveDateTime, HistoryOrder "

                dt = DBUtil.List(cmdText, objCnn)
            Else
                tmpStr = "Create History For Summary Report"
                ' Counts events per shop and front function where DisplayInReport is above 0.
                ' Table moves count distinct (MoveDateTime, transaction, computer), so a move
                ' split over several target tables counts once. Order moves also distinguish
                ' OrderDateTime, so three rows of one move with two order times count 2. Deletions
                ' count rows. UNION removes rows that are identical in all three columns.
                cmdText = "Select g.ShopID, g.FrontFunctionID, Count(Distinct MoveDateTime, TransactionID, ComputerID) as NumberFrontFunction From MoveTableTemp" & posComID & " g, FrontFunctionDescription ff Where g.FrontFunctionID = ff.FrontFunctionID AND " _
                    & "ff.DisplayInReport > 0 Group By g.ShopID, g.FrontFunctionID " _
                    & " UNION Select g.ShopID, g.FrontFunctionID, Count(Distinct MoveDateTime, OrderDateTime, TransactionID, ComputerID) as NumberFrontFunction From MoveOrderTemp" & posComID & " g, FrontFunctionDescription ff Where g.FrontFunctionID = ff.FrontFunctionID AND " _
                    & "ff.DisplayInReport > 0 Group By g.ShopID, g.FrontFunctionID " _
                    & " UNION Select g.ShopID, g.FrontFunctionID, Count(*) as NumberFrontFunction From DeleteOrderTemp" & posComID & " g, FrontFunctionDescription ff Where g.FrontFunctionID = ff.FrontFunctionID AND " _
                    & "ff.DisplayInReport > 0 Group By g.ShopID, g.FrontFunctionID Order By ShopID, FrontFunctionID "
                dt = DBUtil.List(cmdText, objCnn)
            End If

            ' Both ByRef tables are replaced with new empty ones, so the detail branch hands back
            ' empty tables instead of whatever the caller passed in.
            dtFrontFunctionColumn = New DataTable
            dtShopData = New DataTable
            If isForSummaryData = True Then
                dtFrontFunctionColumn = New DataTable
                ' Each column row pairs a front function id with its header text in the chosen
                ' language.
                dtFrontFunctionColumn.Columns.Add("FrontFunctionID", Type.GetType("System.Int32"))
                dtFrontFunctionColumn.Columns.Add("FrontFunctionColumn", Type.GetType("System.String"))

                tmpStr = "Get FrontFunction Description"
                Dim dt2 As DataTable
                Dim dr As DataRow
                If LangID = 2 Then
                    frontFunctionName = " Description_TH As FrontFunctionColumn"
                Else
                    frontFunctionName = " Description As FrontFunctionColumn "
                End If
                ' Walks the id lists in the order their sections were enabled, each list ordered
                ' by FrontFunctionGroupID and then id. An id already added is skipped and keeps
                ' its first position; ids 8, 9, 11 and 12 can appear in both the move-table and
                ' move-order lists. With no section enabled the list is empty and no columns are
                ' made.
                For i As Integer = 0 To frontFunctionIdList.Length - 1
                    cmdText = "Select FrontFunctionID, " _
                        & frontFunctionName _
                        & " From FrontFunctionDescription Where DisplayInReport <> 0 AND FrontFunctionID IN (" _
                        & frontFunctionIdList(i) & ") Order By FrontFunctionGroupID, FrontFunctionID "
                    dt2 = DBUtil.List(cmdText, objCnn)
                    For j As Integer = 0 To dt2.Rows.Count - 1
                        ' DataTable.Select, with the id pasted into the filter, finds a column
                        ' that was already added.
                        If dtFrontFunctionColumn.Select("FrontFunctionID = " & dt2.Rows(j)("FrontFunctionID")).Length = 0 Then
                            dr = dtFrontFunctionColumn.NewRow
                            dr("FrontFunctionID") = dt2.Rows(j)("FrontFunctionID")
                            ' A NULL description becomes an empty string, so the column header is
                            ' never DBNull.
                            If IsDBNull(dt2.Rows(j)("FrontFunctionColumn")) = True Then
                                dt2.Rows(j)("FrontFunctionColumn") = ""
                            End If
                            dr("FrontFunctionColumn") = dt2.Rows(j)("FrontFunctionColumn")
                            dtFrontFunctionColumn.Rows.Add(dr)
                        End If
                    Next
                Next

                ' Returns the shops named in groupOfShopID, ordered by ProductLevelOrder and then
                ' by name.
                cmdText = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where ProductLevelID IN (" & groupOfShopID & ") " _
                    & "Order By ProductLevelOrder, ProductLevelName "
                dtShopData = DBUtil.List(cmdText, objCnn)
            End If

            ' Drops every work table, including ones this run never created, which IF EXISTS
            ' allows. When an error jumps to the Catch these drops are skipped; the next run with
            ' the same posComID drops the tables before recreating them.
            tmpStr = "Drop Table"
            cmdText = "Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveTableTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveOrderDetailTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveOrderTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveTransactionPayDetailTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists MoveTransTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)
            cmdText = "Drop Table If Exists DeleteOrderTemp" & posComID & ";"
            DBUtil.sqlExecute(cmdText, objCnn)

        Catch ex As Exception
            dt = New DataTable
            ' Writes the stage label and the exception text to the error log, then rethrows. The
            ' caller therefore gets the exception and no table is returned.
            POSUtilSQL.InsertErrorDetail(DBUtil, objCnn, "Error At " & tmpStr & " : " & ex.ToString)
            Throw ex
        End Try
        ' dt holds either the event rows or the summary counts, depending on isForSummaryData.
        Return dt
    End Function

End Class
