-- The test application's row (the providers' applicationName in tests/Web.config).
insert into Aplicacao (Nome) values ('Testes');
