-- The test application's row (the providers' applicationName in tests/Web.config).
insert into Aplicacao (Nome) values ('Testes');
-- Another application, whose roles the tests' providers must never see.
insert into Aplicacao (Nome) values ('Outra');
