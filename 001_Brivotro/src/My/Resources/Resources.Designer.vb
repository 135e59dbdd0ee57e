Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  ローカライズされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Brivotro.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  すべてについて、現在のスレッドの CurrentUICulture プロパティをオーバーライドします
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;items&gt;
        '''  &lt;item&gt;
        '''    &lt;text&gt;基本操作ボタンの役割&lt;/text&gt;
        '''    &lt;detail&gt;「最新化」: 選択フォルダ内をすべてクリアし、強制再取得する。
        '''「設定」: このダイアログを表示
        '''「停止」: フォルダの検索を停止
        '''「ジャーナル」: ジャーナルログを表示
        '''「メール」: 管理者宛にメールを送信
        '''「ｘ」: アプリを終了する
        '''＊「メモ」は未実装&lt;/detail&gt;
        '''  &lt;/item&gt;
        '''  &lt;item&gt;
        '''    &lt;text&gt;制限なし？&lt;/text&gt;
        '''    &lt;detail&gt;拡張子が設定されていないため、階層に載っているすべてのファイルが対象となります。&lt;/detail&gt;
        '''  &lt;/item&gt;
        '''&lt;/items&gt;
        '''  に類似したローカライズされた文字列を検索します。
        '''</summary>
        Friend ReadOnly Property help() As String
            Get
                Return ResourceManager.GetString("help", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
