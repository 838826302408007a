-- The test application's row (the providers' applicationName in tests/App.config).
insert into Aplicacao (Nome) values ('Testes');
