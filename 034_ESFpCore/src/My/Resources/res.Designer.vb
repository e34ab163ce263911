Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  リソース文字列などを検索するための、厳密に型指定されたリソース クラスです。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class res
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ESFpCore.res", GetType(res).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  厳密に型指定されたこのリソース クラスを使用して、すべての検索リソースに対し、
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  パラメーター型が無効です。
        '''</summary>
        Friend Shared ReadOnly Property R45400() As String
            Get
                Return ResourceManager.GetString("R45400", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  サポートされていないデータ形式のため、%{PARAM} データを取得できませんでした。
        '''</summary>
        Friend Shared ReadOnly Property R45401() As String
            Get
                Return ResourceManager.GetString("R45401", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  パラメーター {PARAM} は読み取り専用です。
        '''</summary>
        Friend Shared ReadOnly Property R45402() As String
            Get
                Return ResourceManager.GetString("R45402", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R45403() As String
            Get
                Return ResourceManager.GetString("R45403", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R45404() As String
            Get
                Return ResourceManager.GetString("R45404", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  指定されたデバイスが見つかりません。
        '''</summary>
        Friend Shared ReadOnly Property R45405() As String
            Get
                Return ResourceManager.GetString("R45405", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  指定されたカメラ チャンネルは現在使用されています。
        '''</summary>
        Friend Shared ReadOnly Property R45406() As String
            Get
                Return ResourceManager.GetString("R45406", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  指定されたカメラ チャンネルが見つかりません。
        '''</summary>
        Friend Shared ReadOnly Property R45407() As String
            Get
                Return ResourceManager.GetString("R45407", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  すべてのカメラ チャンネルは既に使用されています。
        '''</summary>
        Friend Shared ReadOnly Property R45408() As String
            Get
                Return ResourceManager.GetString("R45408", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  指定されたバーコードの種類は有効ではありません。
        '''</summary>
        Friend Shared ReadOnly Property R45500() As String
            Get
                Return ResourceManager.GetString("R45500", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  バーコード イメージ データが無効です。バーコードが読み取れませんでした。
        '''</summary>
        Friend Shared ReadOnly Property R45501() As String
            Get
                Return ResourceManager.GetString("R45501", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  内部バーコード デコーダ (Windows Media SDK) で読み取りエラーが発生しました。
        '''</summary>
        Friend Shared ReadOnly Property R45502() As String
            Get
                Return ResourceManager.GetString("R45502", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  内部バーコード デコーダ (BarcodeMan SDK) で読み取りエラーが発生しました。
        '''</summary>
        Friend Shared ReadOnly Property R45503() As String
            Get
                Return ResourceManager.GetString("R45503", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  内部バーコード デコーダ (Win/XScan SDK) で読み取りエラーが発生しました。
        '''</summary>
        Friend Shared ReadOnly Property R45504() As String
            Get
                Return ResourceManager.GetString("R45504", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  内部バーコード デコーダ (Medita SDK) で読み取りエラーが発生しました。
        '''</summary>
        Friend Shared ReadOnly Property R45505() As String
            Get
                Return ResourceManager.GetString("R45505", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  当該デバイスはシングル トリガーのデバイスです。
        '''</summary>
        Friend Shared ReadOnly Property R45506() As String
            Get
                Return ResourceManager.GetString("R45506", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  TIFF ローダーがシックネス被覆率を計算できませんでした。イメージ データが無効な可能性があります。
        '''</summary>
        Friend Shared ReadOnly Property R45507() As String
            Get
                Return ResourceManager.GetString("R45507", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  TIFF ローダーがゆがみ角度を計算できませんでした。イメージ データに必要な情報が含まれていない可能性があります。
        '''</summary>
        Friend Shared ReadOnly Property R45508() As String
            Get
                Return ResourceManager.GetString("R45508", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：スキャンに失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45509() As String
            Get
                Return ResourceManager.GetString("R45509", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：指定サイズのバンドから有効なロウを取得できません。
        '''</summary>
        Friend Shared ReadOnly Property R45510() As String
            Get
                Return ResourceManager.GetString("R45510", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：指定回転角度でのスキャニングに失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45511() As String
            Get
                Return ResourceManager.GetString("R45511", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ビットの取得に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45512() As String
            Get
                Return ResourceManager.GetString("R45512", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：矩形領域を検出できません。
        '''</summary>
        Friend Shared ReadOnly Property R45513() As String
            Get
                Return ResourceManager.GetString("R45513", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ビット推定に失敗、又は誤ったルートを選択しました。
        '''</summary>
        Friend Shared ReadOnly Property R45514() As String
            Get
                Return ResourceManager.GetString("R45514", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ビット クロスチェックに失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45515() As String
            Get
                Return ResourceManager.GetString("R45515", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：コード フォーマットが違います。
        '''</summary>
        Friend Shared ReadOnly Property R45516() As String
            Get
                Return ResourceManager.GetString("R45516", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ID パターンが不正です。
        '''</summary>
        Friend Shared ReadOnly Property R45517() As String
            Get
                Return ResourceManager.GetString("R45517", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ID 反転に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45518() As String
            Get
                Return ResourceManager.GetString("R45518", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ID ビット デコードに失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45519() As String
            Get
                Return ResourceManager.GetString("R45519", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：整形コード推定に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45520() As String
            Get
                Return ResourceManager.GetString("R45520", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：CW Decode に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45521() As String
            Get
                Return ResourceManager.GetString("R45521", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：再構成データ復元に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45522() As String
            Get
                Return ResourceManager.GetString("R45522", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：不明なコンストラクタです。
        '''</summary>
        Friend Shared ReadOnly Property R45523() As String
            Get
                Return ResourceManager.GetString("R45523", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ラスト シンボルの不正です。
        '''</summary>
        Friend Shared ReadOnly Property R45524() As String
            Get
                Return ResourceManager.GetString("R45524", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：ラストのコードワードの数の指定が異常です。
        '''</summary>
        Friend Shared ReadOnly Property R45525() As String
            Get
                Return ResourceManager.GetString("R45525", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  PDF417：CW 整形に失敗しました。
        '''</summary>
        Friend Shared ReadOnly Property R45526() As String
            Get
                Return ResourceManager.GetString("R45526", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
