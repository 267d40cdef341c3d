using System;
using System.Reflection;
using System.Runtime.InteropServices;

// 一般的なアセンブリ情報は以下の属性セットを通して制御されます。
// これらの属性値を変更して、
// アセンブリに関連付けられた情報を変更してください。

// アセンブリ属性値を確認します。

[assembly: AssemblyTitle("OM.PluginService")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("")]
[assembly: AssemblyProduct("OpenM.PluginService")]
[assembly: AssemblyCopyright("Copyright ©  2013 Sample Author")]
[assembly: AssemblyTrademark("")]

[assembly: CLSCompliant(true)]
[assembly: Guid("c71e788c-aa05-4d1b-adc1-16ff7aa902fe")]

// アセンブリのバージョン情報は、以下の 4 つの値で構成されています:
//
//      メジャー バージョン
//      マイナー バージョン
//      ビルド番号
//      Revision
//
// すべての値を指定するか、下のように '*' を使ってビルドおよびリビジョン番号を 
// 既定値にすることができます:

[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
