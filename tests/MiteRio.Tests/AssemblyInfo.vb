' テストは FK01 の大域変数（gcnnMain、gstrKaiCd …）とデータベースを共有するので、並列に実行しない。
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
