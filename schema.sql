-- PostgreSQL schema of the movie catalogue, loaded into a new database by start.sh.
-- Names are left unquoted, so PostgreSQL keeps them in lower case and the given SQL finds them.
create table 監督 (
    監督ID varchar(10) primary key,
    名前 varchar(50)
);

create table 映画 (
    映画ID varchar(10) primary key,
    タイトル varchar(100),
    監督ID varchar(10),
    公開年 integer,
    動員数 integer
);

-- No page adds directors, so they come with the schema.
insert into 監督 values ('D01', '黒澤明'), ('D02', '小津安二郎'), ('D03', '宮崎駿'), ('D04', 'Pat O''Connor');

insert into 映画 values
    ('M01', '七人の侍', 'D01', 1954, 2000000),
    ('M02', '東京物語', 'D02', 1953, 1000000),
    ('M03', 'となりのトトロ', 'D03', 1988, 800000),
    ('M04', '千と千尋の神隠し', 'D03', 2001, 23000000);
