-- The example's application row (the providers' applicationName in examples/App.config).
insert into Aplicacao (Nome) values ('Exemplo');
