Namespace ModuleLayers.WI
	''' <summary>
	''' Konstanten für Intervalltypen
	''' </summary>
	Public Enum MTIntervalTypes
		''' <summary>
		''' Values are explicit and not in declaration order; several members were placed out of
		''' numeric sequence.
		''' </summary>
		NichtDefiniert = 0

		''' <summary>
		''' Intervall [täglich]
		''' </summary>
        Taeglich = 1
		Woechentlich = 2

        ''' <summary>
        ''' The value 3 sits between Woechentlich and Monatlich, while QuartalAnfangEnde is 21.
        ''' </summary>
        Quartal = 3

		''' <summary>
		''' Intervall [Quartal 2nd mo]
		''' </summary>
        QuartalAnfangEnde = 21
		''' <summary>
		''' Intervall [monatlich]
		''' </summary>
        Monatlich = 4
		''' <summary>
		''' Intervall [monatl. (Start-,Ende)]
		''' </summary>
        MonatlichAnfangEnde = 20
		''' <summary>
		''' Intervall [2-monatlich]
		''' </summary>
		ZweiMonatlich = 13
		''' <summary>
		''' Intervall [halbjährlich]
		''' </summary>
		Halbjaehrlich = 5
		''' <summary>
		''' Intervall [jährlich]
		''' </summary>
		Jaehrlich = 6
		''' <summary>
		''' Intervall [nur nach bedarf]
		''' </summary>
        Bedarf = 7
        ''' <summary>
        ''' Intervall [täglich (Mo-Fr)]
        ''' </summary>
        TaeglichWT = 8

		''' <summary>
		''' Intervall [2-jährlich]
		''' </summary>
		Jaehrig2 = 9
		''' <summary>
		''' Intervall [3-jährlich]
		''' </summary>
		Jaehrig3 = 10
		''' <summary>
		''' Intervall [5-jaehrig]
		''' </summary>
		Jaehrig5 = 11
		''' <summary>
		''' Intervall [10-jährig]
		''' </summary>
		Jaehrig10 = 12


        ''' <summary>
        ''' Intervall [4-monatlich]
        ''' </summary>
		VierMonatlich = 17
        ''' <summary>
        ''' Intervall [zweiwöchentlich]
        ''' </summary>
        ZweiWoechentlich = 18

        ''' <summary>
        ''' Intervall [4-jaehrig]
        ''' </summary>
        Jaehrig4 = 14
        ''' <summary>
        ''' Intervall [6-jaehrig]
        ''' </summary>
        Jaehrig6 = 15

        ''' <summary>
        ''' Intervall [12-jaehrig]
        ''' </summary>
        Jaehrig12 = 16

        ''' <summary>
        ''' The value 19 falls between Jaehrig12 (16) and MonatlichAnfangEnde (20).
        ''' </summary>
        Jaehrig2halb = 19
        High_Cleaning = 22
        ManuellDateMove = 23
        OneTimeMaintain = 24


        ' Neutrale Intervalle:
        ''' <summary>
        ''' Intervall [Tage]
        ''' </summary>
        Tage = 100
        ''' <summary>
        ''' Intervall [Wochen]
        ''' </summary>
        Wochen = 101
        ''' <summary>
        ''' Intervall [Monate]
        ''' </summary>
        Monate = 102
        ''' <summary>
        ''' Intervall [Jahre]
        ''' </summary>
        Jahre = 103


    End Enum
End Namespace
