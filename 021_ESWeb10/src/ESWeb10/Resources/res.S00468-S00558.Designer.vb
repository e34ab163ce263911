Namespace ESWeb10.Resources
    Partial Public Class res

        Public Shared ReadOnly Property S00468() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7402), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00469() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7418), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00470() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7434), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00471() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7450), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00472() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7466), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00473() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7482), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00474() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7498), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00475() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7514), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00476() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7530), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00477() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7546), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00478() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7562), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00479() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7578), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00480() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7594), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00481() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7610), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00482() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7626), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00483() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7642), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00484() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7658), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00485() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7674), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00486() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7690), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00487() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7706), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00488() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7722), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00489() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7738), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00490() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7754), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00491() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7770), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00492() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7786), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00493() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7802), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00494() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7818), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00495() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7834), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00496() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7850), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00497() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7866), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00498() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7882), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00499() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7898), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00500() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7914), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00501() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7930), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00502() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7946), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00503() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7962), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00504() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7978), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00505() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(7994), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00506() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8010), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00507() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8026), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00508() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8042), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00509() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8058), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00510() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8074), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00511() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8090), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00512() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8106), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00513() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8122), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00514() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8138), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00515() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8154), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00516() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8170), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00517() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8186), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00518() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8202), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00519() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8218), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00520() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8234), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00521() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8250), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00522() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8266), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00523() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8282), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00524() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8298), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00525() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8314), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00526() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8330), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00527() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8346), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00528() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8362), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00529() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8378), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00530() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8394), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00531() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8410), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00532() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8426), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00533() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8442), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00534() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8458), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00535() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8474), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00536() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8490), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00537() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8506), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00538() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8522), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00539() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8538), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00540() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8554), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00541() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8570), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00542() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8586), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00543() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8602), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00544() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8618), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00545() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8634), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00546() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8650), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00547() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8666), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00548() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8682), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00549() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8698), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00550() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8714), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00551() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8730), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00552() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8746), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00553() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8762), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00554() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8778), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00555() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8794), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00556() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8810), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00557() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8826), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00558() As String
            Get
                Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(8842), resourceCulture)
            End Get
        End Property

    End Class
End Namespace
