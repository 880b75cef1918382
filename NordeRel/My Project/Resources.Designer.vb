Namespace My.Resources

    ''' <summary>
    ''' Strings of My Project\Resources.resx (embedded as NordeRel.Resources).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("NordeRel.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property strCONCRETE_RECTANGULAR_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_RECTANGULAR_COLUMN", Culture)
            End Get
        End Property

        Friend ReadOnly Property strCONCRETE_ROUND_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_ROUND_COLUMN", Culture)
            End Get
        End Property

        Friend ReadOnly Property strCONCRETE_SQUARE_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_SQUARE_COLUMN", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_RECTANGULAR_COLUMN() As String
            Get
                Return ResourceManager.GetString("strPRECAST_RECTANGULAR_COLUMN", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_DOUBLE_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_DOUBLE_TEE", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_INVERTED_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_INVERTED_TEE", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_L_SHAPED_BEAM() As String
            Get
                Return ResourceManager.GetString("strPRECAST_L_SHAPED_BEAM", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_RECTANGULAR_BEAM() As String
            Get
                Return ResourceManager.GetString("strPRECAST_RECTANGULAR_BEAM", Culture)
            End Get
        End Property

        Friend ReadOnly Property strCONCRETE_RECTANGULAR_BEAM() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_RECTANGULAR_BEAM", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPRECAST_SINGLE_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_SINGLE_TEE", Culture)
            End Get
        End Property

        Friend ReadOnly Property strPlate() As String
            Get
                Return ResourceManager.GetString("strPlate", Culture)
            End Get
        End Property

        Friend ReadOnly Property strRoundBar() As String
            Get
                Return ResourceManager.GetString("strRoundBar", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDEPTH() As String
            Get
                Return ResourceManager.GetString("strDEPTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strWIDTH() As String
            Get
                Return ResourceManager.GetString("strWIDTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strSTEM_WIDTH() As String
            Get
                Return ResourceManager.GetString("strSTEM_WIDTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strSLAB_DEPTH() As String
            Get
                Return ResourceManager.GetString("strSLAB_DEPTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strTEE_WIDTH() As String
            Get
                Return ResourceManager.GetString("strTEE_WIDTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strSeat() As String
            Get
                Return ResourceManager.GetString("strSeat", Culture)
            End Get
        End Property

        Friend ReadOnly Property strLENGTH() As String
            Get
                Return ResourceManager.GetString("strLENGTH", Culture)
            End Get
        End Property

        Friend ReadOnly Property strTHICKNESS() As String
            Get
                Return ResourceManager.GetString("strTHICKNESS", Culture)
            End Get
        End Property

        Friend ReadOnly Property strAngle() As String
            Get
                Return ResourceManager.GetString("strAngle", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralColumnsSteel() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsSteel", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralColumnsConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsConcrete", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralColumnsWood() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsWood", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralFramingSteel() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingSteel", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralFramingConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingConcrete", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralFramingPrecaseConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingPrecaseConcrete", Culture)
            End Get
        End Property

        Friend ReadOnly Property nameStructuralFramingWood() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingWood", Culture)
            End Get
        End Property

        Friend ReadOnly Property String1() As String
            Get
                Return ResourceManager.GetString("String1", Culture)
            End Get
        End Property

        Friend ReadOnly Property String2() As String
            Get
                Return ResourceManager.GetString("String2", Culture)
            End Get
        End Property

    End Module

End Namespace
