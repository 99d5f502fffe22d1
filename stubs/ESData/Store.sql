-- The ES server's store (SQLite): a table per entity of the data library, a column per property the add-in reads.
-- Column types are left to SQLite. Stored procedures and functions are SQL text kept in es_proc by name.
create table if not exists ESDept(Id integer primary key,Name,ParentId default 0,IsOuter default 0);
create table if not exists ESRole(Id integer primary key,Name,BuiltIn default 0);
create table if not exists ESUser(Id integer primary key,Name,LoginName,DeptId default 0,OrgId default 0,UserType default 0,IsDesigner default 0,LinkId default 0);
create table if not exists ESRoleGroup(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESRoleClass(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESDataDomain(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESDBField(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESDBTable(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdDropdown(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdFormControl(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdList(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESWebApi(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdTree(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdTreeItem(TreeId integer,Id integer,Name);
create table if not exists ESFillStd(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStdClass(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESTmpWord(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESTmpClass(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists cMenu(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists cBO(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists cESBanner(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists cRuleCadWriter(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESDataSource(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESViewClass(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESWebApiClass(Id integer,Name default '',ParentId default 0,ClassId default 0,DesignerId default 0,Kind default '');
create table if not exists ESStd2dBarCode(Id integer primary key,Name default '',ClassId default 0,DesignerId default 0,CodeType default 0,SplitChars default '');
create table if not exists cTmp(RtId primary key,Name,RtName,ClassId default 0,QryOnly default 0,FileFormat default 0,HasWorkflow default 0,DesignerId default 0,Css default '');
create table if not exists cTmpProp(RtId primary key,ProtectPwd,ProtectType,ProtectOnOpen,LockFormula,SelLockedCell,SetFormat,CalculationFormula,CalculationFormulaUpd,SaveFile,TimingSave,TimingSaveInterval,TimingSaveIntervalUnit,AutoSaveFillRtfIds,MergeLink,CheckValid,MaxPrintTimes default 0);
create table if not exists cTmpOpGroup(Id integer primary key,RtId,TId default 0,Name,Ops);
create table if not exists cUserTmpAcl(UserId,RtId,[create] default 0,export default 0,print default 0,saveLocal default 0,deleteDetail default 0);
create table if not exists cRule(RuleId integer primary key,RuleName,RuleKind default '',RtId default '',RuleType default 0,SuperRuleType default 0,Op default '',AppOrder default 0,AppVBA,Disabled default 0,Spec,DestTabLocalName,IfClearDataFld,HasMatchOp,IfDelRow,IsNullLock,IsUnLock,HasCurUserParam,HInterval,IntervalUnit,StartCondSpec,StopCondSpec,StopCondJudgeAt,OrientPartn,FillOp,FillContent,SubOp,OverwriteSpace,BackFromStr,OpCondSpec,ActionDef);
create table if not exists ESRtTable(Id integer primary key,RtId,Name,Style,SheetId,Rf,Cf,Rt,Ct,Created default 0,Required default 0,ExtRightward default 0,ExtDownward default 0);
create table if not exists ESRtField(Id integer primary key,RttId,Name,HeadMark,BaseType,SpecialBaseType,StdType,StdId,StdName,SheetId,Rf,Cf,Rt,Ct,DataRng,L,LocType,LinkType,[NotNull],NotNullCondSpec,NotNullCondDistinct,IsPk,IsIdentity,Prompt,FillPrompt,OpCondSpec,OpCondSpecLinkRt,FilterNoMatch,TreeSeparateFill,StdFilter,StdFilterSpec,StdMia,ListFill,MultiSel,ListGrpSpec,CheckDescendant,IsUrl,Is2dBarcode,IsSignature,NoClear,IsMerge,MergeDependFld,FldSpecial,InputFingerPrint,RtnTypeOnFpMatched,RtnOnFpMatched,RtnOnFpMatchFail,ScopeOfFpMatch,RtfIdForFpMatch,FldMeanForFpMatch,FileSizeLimit,FileExt,TimeFmt,AutoCompress,IgnoreChar,DateAutoPopup,AutoIdGen default 0,StdValRefresh default 0);
create table if not exists ESRtFldLink(RtfId,LinkRtId,LinkRtName,LinkToUrl,LinkPara,LinkEditMode default 0,LinkIgnoreFill default 0,CheckAuth default 0,CloseOriCase default 0);
create table if not exists ESRtFldStd(RtfId,StdId,TreeRtnType default 0,SortByNode default 0,BarcodeMia default 0,UseTypeOf2dBarcode default 0,BindRtfIds default '');
create table if not exists ESRtFldStdBind(RtfId,BindRtfId,no default 0);
create table if not exists ESRtFldPropBind(RtfId,Type,BindRtfId);
create table if not exists ES_RuleRel_Rtfs(ruleId,rtfId);
create table if not exists ES_WftRules(tid,ruleId);
create table if not exists es_tmpsheet(rtId,sheetId,ifProtect default 0);
create table if not exists Rt_FillProp(FieldName,Caption default '*',DataType,DefaultValue,Format,Hint,rtId,TId default 0,FldsBase64 default '');
create table if not exists ESSheetPropXml(RtId primary key,Xml);
create table if not exists cRepCase(kk,PrintSeq,PrintUser,Times default 0,primary key(kk,PrintSeq,PrintUser));
create table if not exists CESType_AclRule(RWScope default 0,RWDeptSet default 0,RWRoleSet default 0,DesignAllUserIds default '');
create table if not exists CESType_LoginRule(MaxTryTimes default 0,LockMinutes default 0);
create table if not exists ESShareDocSetting(UseShareDoc default 0,ShareDocServerUrl default '');
create table if not exists ESHome(UseFingerPrint default 0,WorkSectionPromptStyle default '');
create table if not exists es_sysid(kind primary key,lastId);
create table if not exists es_autoid(rtId,fldId,lastId,primary key(rtId,fldId));
create table if not exists es_file(no primary key,kk,kind,name,path);
create table if not exists es_wftactor(fldId primary key,nextFldIds);
create table if not exists es_formversion(formKey primary key,version);
create table if not exists es_proc(name primary key,sql);
create table if not exists CESType_UserOption(UserId primary key,TabVisible default 1,Security default 0,MoveDirect default 1,StatusBar default '',HideEditBox default 0,ShortCuts default '');
create table if not exists es_case(kk primary key,rtId,userId default 0,wiId default '');
create view if not exists ES_v_RTFS as select t.RtId as rtId,f.RttId as rttId,f.Id as rtfId,f.StdType as stdType,
  ifnull((select s.UseTypeOf2dBarcode from ESRtFldStd s where s.RtfId=f.Id),0) as useTypeOf2dBarcode,f.AutoIdGen as autoIdGen,
  t.Style as style,f.HeadMark as headmark,f.StdValRefresh as StdValRefresh,f.SheetId as sheetId,f.Rf as RF,f.Rt as RT,f.Cf as CF,f.Ct as CT,
  t.Name as DtName,f.Name as FldName,f.DataRng as DataRng from ESRtField f join ESRtTable t on t.Id=f.RttId;
create view if not exists ES_v_RTFIDBIND as select b.RtfId as rtfId,c.RttId as bindRttId,b.BindRtfId as bindRtfId,a.RttId as rttId,b.no as no
  from ESRtFldStdBind b join ESRtField a on a.Id=b.RtfId join ESRtField c on c.Id=b.BindRtfId;
create view if not exists ES_v_RuleQry as select * from cRule where RuleKind='qry';
create view if not exists ES_v_AllUpdRules as select * from cRule where RuleKind='upd';
